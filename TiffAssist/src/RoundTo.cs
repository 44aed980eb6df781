/*
 * Lists the rounding steps a value can be snapped to, each member carrying a Description attribute
 * with the fraction shown for it, such as 1/16 for Sixteenths.
 */
using System.ComponentModel;

namespace TiffAssist
{
    public enum RoundTo
    {
        [Description("None")]
        None = 0,

        [Description("1/10")]
        Tenths = 1,

        [Description("1/100")]
        Hundredths = 2,

        [Description("1/1000")]
        Thousandths = 3,

        [Description("1/16")]
        Sixteenths = 4,

        [Description("1/32")]
        ThirtySeconds = 5,

        [Description("1/64")]
        SixtyFourths = 6,

        [Description("1/128")]
        HundredTwentyEighths = 7,

        [Description("1/1024")]
        ThousandTwentyFourths = 8
    }
}
