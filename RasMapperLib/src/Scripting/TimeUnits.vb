' Time units for scripting, with explicit values 0, 1 and 2 for None, Hours and Days.
Namespace Scripting
Public Enum TimeUnits
    None = 0
    Hours = 1
    Days = 2
End Enum
End Namespace
