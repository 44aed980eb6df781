/*
 * Creates a CustomWindow and exposes its handle as HWND. The window is given a fresh GUID string
 * and a callback that accepts only text with exactly three '|'-separated fields. The third field
 * is parsed as an invariant-culture fraction and reported as a truncated percentage, so "a|b|0.25"
 * gives 25 and "a|b|0.999" gives 99.
 */
using System;
using System.Globalization;
using Utility.Windows;

namespace Utility.Progress
{
  public class RasHWNDProgressReporter : ProgressReporter, IDisposable
  {
    CustomWindow _cw;
    public IntPtr HWND { get => _cw.HWND; }
    public RasHWNDProgressReporter() : base()
    {
      _cw = new CustomWindow(Guid.NewGuid().ToString(),
        msg =>
        {
          if (string.IsNullOrEmpty(msg))
            return;

          var parse = msg.Split('|');
          if (parse == null || parse.Length != 3) // exception, bad message
            return;

          var strProg = parse[2];

          float prog;
          if (float.TryParse(strProg, NumberStyles.Float, CultureInfo.InvariantCulture, out prog))
          {
            ReportProgress((int)(100.0f * prog));
          }
        }
       );
    }

    public void Dispose()
    {
      _cw?.Dispose();
    }
  }
}
