' Stands in for DevExpress.Office.Services.IUriStreamProvider, the service interface through
' which the DevExpress rich-text engine loads pictures named by a URI. The plain stand-in loads
' no pictures, so nothing here calls it; it is only implemented (CustomImageStreamProvider).
Namespace DevExpress.Office.Services

    Public Interface IUriStreamProvider
        Function GetStream(uri As String) As System.IO.Stream
    End Interface

End Namespace
