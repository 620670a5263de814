''' <summary>
''' Contract for returning one sorted, filtered page of rows as a DataTable.
''' </summary>
Public Interface IDataPageRetriever
    Function SupplyPageOfData(lowerPageBoundary As Integer, rowsPerPage As Integer, sortColumn As String, filterString As String) As DataTable
End Interface
