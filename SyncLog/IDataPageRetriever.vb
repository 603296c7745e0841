''' <summary>
''' Contract for fetching rows as DataTable pages from a starting row offset, with a total row
''' count.
''' </summary>
Public Interface IDataPageRetriever

    ReadOnly Property RowCount As Integer
    Function SupplyPageOfData(ByVal lowerPageBoundary As Integer, ByVal rowsPerPage As Integer) As System.Data.DataTable
End Interface
