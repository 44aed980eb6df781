/*
 * TiffErrorHandler subclass whose overrides do nothing with the messages passed to them, so
 * LibTiff errors and warnings routed through it produce no output.
 */
using BitMiracle.LibTiff.Classic;

namespace TiffAssist
{
    public class CustomErrorHandler : TiffErrorHandler
    {
        public override void ErrorHandler(Tiff tif, string method, string format, params object[] args)
        {
        }

        public override void ErrorHandlerExt(Tiff tif, object clientData, string method, string format, params object[] args)
        {
            string s = string.Format(format, args);
        }

        public override void WarningHandler(Tiff tif, string method, string format, params object[] args)
        {
        }

        public override void WarningHandlerExt(Tiff tif, object clientData, string method, string format, params object[] args)
        {
        }
    }
}
