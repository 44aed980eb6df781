Imports System.Data

''' <summary>
''' Specifies the minimum functionality of a layer that holds features.
''' </summary>
Public Interface IFeatureLayer

    ''' <summary>
    ''' Returns the table of the layer's features.
    ''' </summary>
    Function FeatureTable() As DataTable

End Interface
