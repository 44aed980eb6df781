''' <summary>
''' Row-indexed sparse matrix with a biconjugate gradient solver that uses the diagonal as its
''' preconditioner.
''' </summary>
Public Class SparseSolver

  Dim _n_1 As Integer
  '  sa[1..ija[ija[1]-1]]: Real   array containing the nonzero elements of a sparse matrix.
  '  ija[1..]:           Integer array containing the column and row numbers of the entries in sa_ .

  Dim _ija() As Integer
  Dim _sa() As Double

  Public Enum enumConvergenceResult
    Converged
    NotConverged
    Crashed
    NoUnknowns
  End Enum

  Dim _p() As Double = Nothing
  Dim _pp() As Double = Nothing
  Dim _r() As Double = Nothing
  Dim _rr() As Double = Nothing
  Dim _z() As Double = Nothing
  Dim _zz() As Double = Nothing

  Dim _iterations As Integer
  Dim _residual As Double
  Dim _convergence As enumConvergenceResult

  ''' <summary>
  ''' _sa(0..n-1) hold the diagonal, slot n is unused, and off-diagonal nonzeros follow by row from
  ''' n+1. _ija(i).._ija(i+1)-1 index row i's off-diagonals, and _ija(k) holds each one's column.
  ''' Example [[4,1],[2,5]]: _sa = {4,5,unused,1,2}, _ija = {3,4,5,1,0}.
  ''' </summary>
  Public Sub CreateSparseMatrix(sizeA As Integer, A(,) As Double)
    ' Translation of Numerical Recipies In C, Chapter 2.7 page 81.
    ' Sparce Matrix Solution

    _n_1 = sizeA - 1

    '    Looks at A and converts to sa and _ija
    '    User inputs square Matrix, A

    '    sa[1..]:            Real   array containing the _n static terms and the number of nonzero off-diagonal elements.
    '    sa[_n+2..k]:        Real   array containing the nonzero off-diagonal elements of a sparse matrix, ordered by rows.

    '    ija[1..]:           Integer array containing the column and row numbers of the entries in sa_ .
    '    ija[_n+2..k]:       Integer array containing the column and row numbers of the entries in _ija, ordered by rows.
    '    ija[1..n+1]:        Integer array containing the locations in arrays _ija and sa_ where the off-diagonal elements of each row begin.
    '    ija[n+2..k]:        Contains the locations in arrays _ija and sa_ where the off-diagonal elements of each row begin.

    '    ija[1] Is set equal to the row in Sa_ where the off diagonal terms start.
    '    ija[1] = _n + 2

    '    ija[i] is the location in sa_ of the first off-diagonal element of the i_th row.
    '    ija[i+1] = ija[i]

    '    Sa_ has the static terms in the first _n terms: sa[i] = A[i][i] . i = 0 to _n-1
    '    sa_[k] k >=_n 
    '    is the array of non-zero off-diagonal terms.

    '    Since each value in _ija is the column number of the corresponding matrix element in sa_ ,
    '    it can only exceed _n

    '    The first execution loop: Compute the number of the off-diagonal terms and put it in ona:

    '' Must get the number of non-zero values for sparse matrix.
    Dim ona As Integer = 0
    Dim ontot As Integer = 0
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer

    For i = 0 To _n_1
      For j = 0 To _n_1
        ' For the diagonal terms, get the off-diagonals
        If A(i, j) <> 0 Then
          If i = j Then
            ona += 1
          Else
            ontot += 1
          End If
        End If
      Next j
    Next i

    ' ontot is the number of nonzero off-diagonals in our problem.

    ' _n + ontot + 1 is the total size needed for _ija and sa_
    ' make it this size now
    k = _n_1 + ontot + 1
    ' Length is n + ontot + 1: n diagonals, the unused slot n, and ontot off-diagonals.
    ReDim _ija(k), _sa(k)

    ' Array for diagonals
    For i = 0 To _n_1
      ' Zero diagonals are stored as well. ASolve divides by these values, so each must be
      ' nonzero.
      _sa(i) = A(i, i)
    Next i

    ' Start of off-diagonal
    _ija(0) = _n_1 + 2

    '   Our off diagonals will go in the _n+1 ordering k and after.
    k = _n_1 + 1
    ' This is the second execution loop

    For i = 0 To _n_1
      For j = 0 To _n_1
        ' For the diagonal terms, get the off-diagonals
        If A(i, j) <> 0 AndAlso (i <> j) Then
          ' Incremented before the store, so the first off-diagonal lands at n + 1, matching
          ' _ija(0).
          k = k + 1
          _sa(k) = A(i, j)
          _ija(k) = j
        End If
      Next j
      ' One past row i's last entry, which is also where row i + 1 starts. A row with no
      ' off-diagonals gets an empty range.
      _ija(i + 1) = k + 1
    Next i

    ' execution is complete
  End Sub

  ''' <summary>
  ''' The arrays are held by reference, not copied, and must follow the CreateSparseMatrix layout.
  ''' </summary>
  Public Sub SetSparseMatrix(sizeA As Integer, ija() As Integer, sa() As Double)
    _n_1 = sizeA - 1
    _ija = ija
    _sa = sa
  End Sub

  ReadOnly Property Iterations As Integer
    Get
      Return _iterations
    End Get
  End Property

  ReadOnly Property Residual As Double
    Get
      Return _residual
    End Get
  End Property

  ''' <summary>
  ''' NoUnknowns has no message and gives an empty string.
  ''' </summary>
  ReadOnly Property ConvergenceResultMessage As String
    Get
      Select Case _convergence
        Case enumConvergenceResult.Converged
          Return "Solution converged on iteration: " & Iterations.ToString
        Case enumConvergenceResult.NotConverged
          Return "Solution solved but not to the specified tolerance with " & Iterations.ToString & " iterations"
        Case enumConvergenceResult.Crashed
          Return "Solution crashed on iteration: " & Iterations.ToString
        Case Else
          Return ""
      End Select
    End Get
  End Property

#Region "ComputeNorm"
  '  Numerical Recipes in C, Chapter 2.7
  Private Function ComputeNorm(x() As Double) As Double
    Dim j As Integer
    Dim sum As Double

    sum = 0.0
    ' Only the first n entries count, because the work arrays may be longer than the current
    ' system.
    For j = 0 To _n_1
      sum = sum + x(j) ^ 2
    Next j

    Return Math.Sqrt(sum)
  End Function
#End Region

#Region "Aroutines"
  '  Numerical Recipes in C, Chapter 2.7

  '' My assumption from ASolve and ATimesX::
  '' It looks like the form for A is sa[0] to sa[_n-1] is just the diagonal matrix (static terms)
  ''
  '' _ija[0] to sa[_n_1] are the column numbers of the off-diagonal terms starting at _n

  Private Sub ASolve(b() As Double, x() As Double)

    ' Solve Preconditioned matrix: A*x = b
    ' Only use the diagonal matrix which is first _n terms of sa
    Dim i As Integer
    For i = 0 To _n_1
      x(i) = b(i) / _sa(i)
    Next i

  End Sub

  Private Sub ATimesX(x() As Double, b() As Double)

    'Calculate b(i) = A(i, j)*x(j)

    ' Multiply A times vector. (not used in preconditioned matrix)
    ' Only change off diagonals of A (those after _n)
    Dim i As Integer
    Dim k As Integer

    For i = 0 To _n_1

      ' Writing the diagonal term first also overwrites any old value left in b.
      b(i) = _sa(i) * x(i)

      ' Start of the off-diagonals to the end
      For k = _ija(i) To _ija(i + 1) - 1
        b(i) += _sa(k) * x(_ija(k))
      Next k
    Next i

  End Sub

  Private Sub ATimesTX(x() As Double, b() As Double)

    '' This Is basically transpose

    '  Multiply Transposed matrix (only off diagonals) _n inverts i and j 
    ' _ija[k] is actually the column number

    Dim i As Integer
    Dim j As Integer
    Dim k As Integer

    ' The diagonal is the same in A and its transpose. This pass also clears b before the
    ' scattered sums below.
    For i = 0 To _n_1
      b(i) = _sa(i) * x(i)
    Next i

    For i = 0 To _n_1
      For k = _ija(i) To _ija(i + 1) - 1
        j = _ija(k)
        ' Element (i, j) of A is element (j, i) of the transpose, so it adds into b(j).
        b(j) = b(j) + _sa(k) * x(i)
      Next k
    Next i
  End Sub
#End Region

#Region "SolveMatrix"
  '  Numerical Recipes in C, Chapter 2.7
  Public Function SolveMatrix(b() As Double, tol As Double, x() As Double, Optional maxIterations As Integer = 0) As enumConvergenceResult

    Dim ak As Double
    Dim bk As Double
    Dim bkm1 As Double
    Dim znrm As Double

    ' Zero means one pass per unknown. A negative value skips the loop and returns NotConverged
    ' with Residual left as NaN.
    If maxIterations = 0 Then
      maxIterations = _n_1 + 1
    End If

    ' Work vectors are kept between calls and only reallocated when x is longer.
    If _p Is Nothing OrElse _p.Count < x.Count Then
      ReDim _p(_n_1), _pp(_n_1), _r(_n_1), _rr(_n_1), _z(_n_1), _zz(_n_1)
    End If

    ' Calculate b to get starting point
    ATimesX(x, _r)

    ' x is both the starting guess and the output. _r = b - A*x, and the shadow residual _rr
    ' starts equal to it.
    Dim j As Integer
    For j = 0 To _n_1
      _r(j) = b(j) - _r(j)
      _rr(j) = _r(j)
    Next j

    znrm = ComputeNorm(b)
    ' A zero right-hand side returns at once with x set to zero. Iterations = -1 marks this exit.
    If znrm = 0 Then
      For j = 0 To _n_1
        x(j) = 0.0
      Next j
      _iterations = -1
      _residual = 0.0
      _convergence = enumConvergenceResult.Converged
      Return _convergence
    End If

    ASolve(_r, _z)

    Dim i As Integer
    Dim k As Integer
    Dim temp As Double
    Dim z As Double

    _residual = Double.NaN
    For i = 1 To maxIterations

      ASolve(_rr, _zz)

      bk = 0.0
      For k = 0 To _n_1
        bk += _z(k) * _rr(k)
      Next k

      If i = 1 Then
        For k = 0 To _n_1
          _p(k) = _z(k)
          _pp(k) = _zz(k)
        Next k
      Else
        ' Ratio of this pass's r·z product to the previous one, which ak holds.
        bkm1 = bk / ak
        For k = 0 To _n_1
          _p(k) = bkm1 * _p(k) + _z(k)
          _pp(k) = bkm1 * _pp(k) + _zz(k)
        Next k
      End If

      ak = bk
      ' _z is reused here to hold A*p, which is why ASolve refills it from _r at the end of each
      ' pass.
      ATimesX(_p, _z)

      temp = 0.0
      For k = 0 To _n_1
        temp += _z(k) * _pp(k)
      Next k

      z = bk / temp

      ' _zz now holds the transpose times _pp. ASolve at the top of the next pass rebuilds it from
      ' _rr.
      ATimesTX(_pp, _zz)

      For j = 0 To _n_1
        x(j) = x(j) + z * _p(j)
        _r(j) = _r(j) - z * _z(j)
        _rr(j) = _rr(j) - z * _zz(j)
      Next j

      ASolve(_r, _z)

      _iterations = i
      ' Relative residual: norm of r divided by norm of b.
      _residual = ComputeNorm(_r) / znrm

      ' A NaN residual is never below tol, so it reaches the ElseIf branch and stops the loop as
      ' Crashed.
      If _residual < tol Then
        _convergence = enumConvergenceResult.Converged
        Return _convergence
      ElseIf Double.IsNaN(_residual) Then
        _convergence = enumConvergenceResult.Crashed
        Return _convergence
      End If
    Next i
    _convergence = enumConvergenceResult.NotConverged
    Return _convergence
  End Function
#End Region

End Class
