''' <summary>
''' Exposes six string properties, each wrapping its own private field with a plain getter and
''' setter that neither validate nor convert. Values come back exactly as stored, and unset ones
''' read as Nothing. The request and point fields share names with NDDRequestData, but the delivery
''' fields here are POINTDELVDATE and POINTDELVTIME rather than POINTDELIVERDATE and
''' POINTDELIVERTIME. Copying values across by property name would therefore miss them. REQUESTCODE
''' is Public here, unlike the Friend property in NDDRequestData.
''' </summary>
Public Class RequestDetail
    Private _REQUESTID As String
    Private _REQUESTCODE As String
    Private _POINTID As String
    Private _POINTNAME As String
    Private _POINTDELVDATE As String
    Private _POINTDELVTIME As String

    Public Property REQUESTID As String
        Get
            Return _REQUESTID
        End Get
        Set(value As String)
            _REQUESTID = value
        End Set
    End Property

    Public Property REQUESTCODE As String
        Get
            Return _REQUESTCODE
        End Get
        Set(value As String)
            _REQUESTCODE = value
        End Set
    End Property

    Public Property POINTID As String
        Get
            Return _POINTID
        End Get
        Set(value As String)
            _POINTID = value
        End Set
    End Property

    Public Property POINTNAME As String
        Get
            Return _POINTNAME
        End Get
        Set(value As String)
            _POINTNAME = value
        End Set
    End Property

    Public Property POINTDELVDATE As String
        Get
            Return _POINTDELVDATE
        End Get
        Set(value As String)
            _POINTDELVDATE = value
        End Set
    End Property

    Public Property POINTDELVTIME As String
        Get
            Return _POINTDELVTIME
        End Get
        Set(value As String)
            _POINTDELVTIME = value
        End Set
    End Property
End Class
