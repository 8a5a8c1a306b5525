''' <summary>
''' Pairs an image name with its data, both held as strings. The setters store whatever they
''' receive, so no format or encoding of ImageData is checked here.
''' </summary>
Public Class PaySlipImageData
    Private ImgName_ As String
    Private ImgData_ As String
    Public Property Imagename() As String
        Get
            Return ImgName_
        End Get
        Set(ByVal value As String)
            ImgName_ = value
        End Set
    End Property
    Public Property ImageData() As String
        Get
            Return ImgData_
        End Get
        Set(ByVal value As String)
            ImgData_ = value
        End Set
    End Property
End Class
