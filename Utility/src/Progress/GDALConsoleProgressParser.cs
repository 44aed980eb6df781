/*
 * Extends the console parser to pull percentages out of standard output. It keeps a sliding window
 * of the last four characters and reports progress whenever two dots are followed by two digits.
 */
using System;

namespace Utility.Progress
{
  public class GDALConsoleProgressParser : ConsoleProgressParser
  {
    public GDALConsoleProgressParser() : base()
    {
      GDALRecentChars = new char[4];
      GDALRecentChars[0] = ' ';
      GDALRecentChars[1] = ' ';
      GDALRecentChars[2] = ' ';
      GDALRecentChars[3] = ' ';
    }
    private char[] GDALRecentChars;

    public override void ReportStdOut(char c)
    {
      base.ReportStdOut(c);
      int? prog = ParseGDALStdOut(c);
      if (prog != null)
        ReportProgress(prog.Value);
    }

    bool has10Happened = false;
    private int? ParseGDALStdOut(char c)
    {
      this.GDALRecentChars[3] = this.GDALRecentChars[2];
      this.GDALRecentChars[2] = this.GDALRecentChars[1];
      this.GDALRecentChars[1] = this.GDALRecentChars[0];
      this.GDALRecentChars[0] = c;

      // Only a two-digit number after two dots matches. For example, in "...40" the window holds
      // '.', '.', '4', '0' when the '0' arrives, which gives 40.
      if (this.GDALRecentChars[3] == '.' && this.GDALRecentChars[2] == '.' && char.IsNumber(this.GDALRecentChars[1]) && char.IsNumber(this.GDALRecentChars[0]))
      {
        int prog = Convert.ToInt32(Convert.ToString(this.GDALRecentChars[1]) + Convert.ToString(this.GDALRecentChars[0]));
        // A three-digit 100 matches as 10 when its second digit arrives. Once any value above 19
        // has appeared, the next 10 is taken as 100 and the flag resets, so "...90...100" yields
        // 90 and then 100.
        if (prog > 19)
          has10Happened = true;
        if(prog == 10 && has10Happened)
        {
          prog = 100;
          has10Happened = false;
        }
        return prog;
      }
      return null;
    }
  }
}
