' Declares an empty abstract class whose protected constructor lets only subclasses create
' instances.
Option Strict On
Option Explicit On


Imports Utility.Math

Namespace Utilities
Public MustInherit Class Stats
    Protected Sub New()
    End Sub

End Class
End Namespace
