''' <summary>
''' Carries a request's fields as auto-properties. Only the two cost fields are Double. Every other
''' field, including delivery date and time, is text. REQUESTCODE is Friend, so it can be read or
''' set only within the same assembly.
''' </summary>
Public Class NDDRequestData
    Public Property REQUESTID As String
    Friend Property REQUESTCODE As String
    Public Property DDINBASKETID As String
    Public Property SHIPPINGCOST As Double
    Public Property TOTALCOST As Double
    Public Property EMAIL As String
    Public Property ADDRESS As String
    Public Property DISTRICTID As String
    Public Property PROVINCEID As String
    Public Property POSTCODE As String
    Public Property TEL As String
    Public Property PAYMENTEVIDENCEPATH As String
    Public Property DDTYPEID As String
    Public Property POINTID As String
    Public Property POINTNAME As String
    Public Property MAPPATH As String
    Public Property POINTDELIVERDATE As String
    Public Property POINTDELIVERTIME As String
End Class
