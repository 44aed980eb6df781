' Solves tridiagonal linear systems with the Thomas algorithm, in single or double precision; the
' two functions differ only in element type. a holds the sub-diagonal with a(0) unused, b the
' diagonal, c the super-diagonal with c(n-1) unused, and r the right-hand side, while u receives
' the solution. No pivoting is done, so the function returns False when a pivot is exactly zero.
Option Strict On
Option Explicit On
Public Class Tridiagonal

    'These algorithms adapted from "Numerical Recipes in C"'
    '...ie. Terrible code'

    Public Shared Function SolveSingle(a As Single(), b As Single(), c As Single(), r As Single(), ByRef u As Single(), Optional n As Integer = -1) As Boolean
        If (a Is Nothing Or b Is Nothing Or c Is Nothing Or r Is Nothing) Then
            Return False
        End If

        ' n defaults to the length of a. A smaller n solves only the leading n-by-n block.
        If n = -1 Then n = a.Count

        If n = 0 OrElse b.Count < n OrElse c.Count < n OrElse r.Count < n Then Return False
        ' For n = 1 only b(0) and r(0) are read, so a may then be shorter than n.
        If n > 1 AndAlso a.Count < n Then Return False


        'Temporary storage'
        Dim gamma As Single(), bet As Single, j As Integer

        If (b(0) = 0) Then Return False
        ' u is reused when it is long enough and otherwise replaced by a new array of n elements.
        ' Entries past n are left as they were.
        If (u Is Nothing OrElse u.Count < n) Then ReDim u(n - 1)
        ReDim gamma(n - 1)

        'Decomposition and forward substitution'
        bet = b(0)
        u(0) = r(0) / bet

        For j = 1 To n - 1
            gamma(j) = c(j - 1) / bet
            bet = b(j) - a(j) * gamma(j)

            'Can throw an error'
            If (bet = 0) Then Return False

            u(j) = (r(j) - a(j) * u(j - 1)) / bet
        Next

        'Back substitution'
        For j = n - 2 To 0 Step -1
            ' Example with n = 2, b = {2, 2}, a(1) = 1, c(0) = 1 and r = {3, 3}: the forward pass
            ' gives u(0) = 1.5, gamma(1) = 0.5, bet = 1.5 and u(1) = 1. This back substitution
            ' then gives u(0) = 1.5 - 0.5 * 1 = 1, so u = {1, 1}.
            u(j) = u(j) - gamma(j + 1) * u(j + 1)
        Next

        Return True
    End Function
    ''' <summary>
    ''' Same algorithm and input rules as SolveSingle, in Double precision.
    ''' </summary>
    Public Shared Function SolveDouble(a As Double(), b As Double(), c As Double(), r As Double(), ByRef u As Double(), Optional n As Integer = -1) As Boolean
        If (a Is Nothing Or b Is Nothing Or c Is Nothing Or r Is Nothing) Then
            Return False
        End If

        If n = -1 Then n = a.Count

        If n = 0 OrElse b.Count < n OrElse c.Count < n OrElse r.Count < n Then Return False
        If n > 1 AndAlso a.Count < n Then Return False


        'Temporary storage'
        Dim gamma As Double(), bet As Double, j As Integer

        If (b(0) = 0) Then Return False
        If (u Is Nothing OrElse u.Count < n) Then ReDim u(n - 1)
        ReDim gamma(n - 1)

        'Decomposition and forward substitution'
        bet = b(0)
        u(0) = r(0) / bet

        For j = 1 To n - 1
            gamma(j) = c(j - 1) / bet
            bet = b(j) - a(j) * gamma(j)

            'Can throw an error'
            If (bet = 0) Then Return False

            u(j) = (r(j) - a(j) * u(j - 1)) / bet
        Next

        'Back substitution'
        For j = n - 2 To 0 Step -1
            u(j) = u(j) - gamma(j + 1) * u(j + 1)
        Next

        Return True
    End Function

End Class
