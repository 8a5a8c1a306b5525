''' <summary>
''' Stores an officer id, a delivery date and a delivery time, each as a string in a private field.
''' Each property's getter and setter pass the value straight through without checks, so any text is
''' kept. Unset values read as Nothing.
''' </summary>
Public Class OrderInPoint
    Private _officerid As String
    Private _deliverydate As String
    Private _deliverytime As String

    Public Property Deliverytime As String
        Get
            Return _deliverytime
        End Get
        Set(value As String)
            _deliverytime = value
        End Set
    End Property

    Public Property Deliverydate As String
        Get
            Return _deliverydate
        End Get
        Set(value As String)
            _deliverydate = value
        End Set
    End Property

    Public Property Officerid As String
        Get
            Return _officerid
        End Get
        Set(value As String)
            _officerid = value
        End Set
    End Property
End Class
