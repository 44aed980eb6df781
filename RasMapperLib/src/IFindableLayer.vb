Imports System.Data

''' <summary>
''' Backs a find control built from an ordered chain of filters. currentFilterValues holds one
''' value per filter, in filter order, up to GetNumberOfFilters. A change at filterIndex resets
''' every later filter, so at that point only the entries up to filterIndex hold a choice. Find
''' and ValidateExpression take the same values together with the expression shown when
''' ShowExpressionBox is True.
''' </summary>
Public Interface IFindableLayer

    ''' <summary>
    ''' Returns the array of filters at the given filterIndex, based on the given currentFilterValues.
    ''' </summary>
    Function GetFilters(filterIndex As Integer, currentFilterValues() As String, overrideFeatureRowFilter As Predicate(Of DataRow)) As String()

    ''' <summary>
    ''' Returns the label's text based on the given currentFilters.
    ''' </summary>
    Function GetFilterLabelText(currentFilters() As String, filterIndex As Integer) As String

    ''' <summary>
    ''' Returns the number of filters.
    ''' </summary>
    ReadOnly Property GetNumberOfFilters() As Integer

    ''' <summary>
    ''' Gets the instructional text.
    ''' </summary>
    ReadOnly Property GetInstructions() As String

    ''' <summary>
    ''' Called when one of the ComboBoxFilters has changed.  Returns the list of Feature ID's that
    ''' pass the filters.  Can return the empty list to 'null' the search.  It is assumed that upon 
    ''' a filter's change, subsequent filters have their selected items reset.
    ''' </summary>
    Function ReactToFilterChanged(currentFilterValues() As String, filterIndex As Integer, changedFilterValue As String) As List(Of Integer)

    ''' <summary>
    ''' Validates the given expression based on the given current filter values.
    ''' </summary>
    Function ValidateExpression(currentFilterValues() As String, expression As String) As String

    ''' <summary>
    ''' Returns a value indicating whether or not the find expression should be shown in the FindControl.
    ''' </summary>
    ReadOnly Property ShowExpressionBox() As Boolean

    ''' <summary>
    ''' Returns the default expression.
    ''' </summary>
    ReadOnly Property DefaultExpression() As String

    ''' <summary>
    ''' Finds the given value.
    ''' </summary>
    Function Find(currentFilterValues() As String, expression As String) As Boolean
End Interface
