Imports System.Web.Optimization

Public Module BundleConfig
    ''' <summary>
    ''' Registers no bundles; the collection passed in is left unchanged.
    ''' </summary>
    Public Sub RegisterBundles(ByVal bundles As BundleCollection)
    End Sub
End Module
