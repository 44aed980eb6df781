Imports System.Runtime.InteropServices

Public Class KeyboardState
    ''' <summary>
    ''' Use Windows API to check on state of key.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, ExactSpelling:=True)>
    Private Shared Function GetKeyState(keycode As Integer) As Short
    End Function

    ''' <summary>
    ''' Get the state of the given key.
    ''' </summary>
    Private Shared Function GetKeyState(key As Keys) As KeyStates

        Dim state As KeyStates = KeyStates.None
        Dim retVal As Short

        ' CInt selects the user32 overload that takes an Integer. Without it, this call would
        ' resolve to this same Keys overload.
        Try
            retVal = GetKeyState(CInt(key))
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' Without user32 (Mono off Windows) the modifier keys are read from WinForms; other keys read as up.
            Dim modifier As Keys = If(key = Keys.ShiftKey, Keys.Shift, If(key = Keys.ControlKey, Keys.Control, If(key = Keys.Menu, Keys.Alt, key)))
            If (modifier = Keys.Shift OrElse modifier = Keys.Control OrElse modifier = Keys.Alt) AndAlso (Control.ModifierKeys And modifier) = modifier Then retVal = &H8000S
        End Try

        'If the high-order bit is 1, the key is down
        'Otherwise, it is up.
        If ((retVal And 32768) = 32768) Then
            state = state Or KeyStates.Down
        End If

        'If the low-order bit is 1, the key is toggled.
        If ((retVal And 1) = 1) Then
            state = state Or KeyStates.Toggled
        End If

        GetKeyState = state

    End Function

    ''' <summary>
    ''' Need to know if the key is down?  Then pass key code.
    ''' </summary>
    Public Shared Function IsKeyDown(key As Keys) As Boolean
        ' Bit 1 matches KeyStates.Down. GetKeyState reports the key state as seen by this thread's
        ' message queue.
        IsKeyDown = (1 And GetKeyState(key)) = 1
    End Function

    ''' <summary>
    ''' Need to know if the key is toggled? Then pass key code.
    ''' </summary>
    Public Shared Function IsKeyToggled(key As Keys) As Boolean
        ' Bit 2 matches KeyStates.Toggled.
        IsKeyToggled = (2 And GetKeyState(key)) = 2
    End Function

    Private Enum KeyStates As Integer
        None = 0
        Down = 1
        Toggled = 2
    End Enum

End Class
