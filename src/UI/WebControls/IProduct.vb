' Contract exposing a read-only array of product code strings.
Namespace UI.WebControls
Public Interface IProduct
    ReadOnly Property ProductCodes() As String()
End Interface
End Namespace
