''' <summary>
''' Reads an item's class and location from lib_item once, when the item is constructed, and exposes
''' them read-only with the item id. Circulation.setproperty uses the class and location to find the
''' lib_ptpolicy loan rule and the holiday calendar for the due date.
''' </summary>
Public Class CirItem

    Private itemid_ As String
    Private itemclassid_ As String = ""
    Private locationid_ As String = ""

    Public Sub New(ByVal itemid As String)
        itemid_ = itemid
        Dim _db As New db
        Dim dt As DataTable = _db.GetDatatable("select itemclassid, locationid from lib_item where itemid = :itemid",
                                               New SQLParam(":itemid", itemid, OracleDbType.Varchar2, 100))
        ' A failed query returns Nothing; the error is logged and both values stay "".
        If dt Is Nothing Then
            _log.Log("CirItem: " & _db.ErrorMsg)
        ElseIf dt.Rows.Count > 0 Then
            itemclassid_ = dt.Rows(0)("itemclassid").ToString
            locationid_ = dt.Rows(0)("locationid").ToString
        End If
    End Sub

    Public ReadOnly Property itemID As String
        Get
            Return itemid_
        End Get
    End Property

    Public ReadOnly Property itemclassID As String
        Get
            Return itemclassid_
        End Get
    End Property

    Public ReadOnly Property locationID As String
        Get
            Return locationid_
        End Get
    End Property

End Class
