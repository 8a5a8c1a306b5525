Imports System.Web.Http
Imports System.Web.Http.Controllers
Imports System.Configuration
Imports LORVATIA.APIAuthentication.APIAuthentication
Public Class APIAuthorizeAttribute
    Inherits AuthorizeAttribute
    ''' <summary>
    ''' Runs before each action of any controller carrying this attribute; when Authorize returns
    ''' False the request goes to the base class handler, which in Web API answers with 401
    ''' Unauthorized.
    ''' </summary>
    Public Overrides Sub OnAuthorization(filterContext As HttpActionContext)
        If Not Authorize(filterContext) Then
            HandleUnauthorizedRequest(filterContext)
        End If
    End Sub

    Protected Overrides Sub HandleUnauthorizedRequest(filterContext As HttpActionContext)
        MyBase.HandleUnauthorizedRequest(filterContext)
    End Sub

    ''' <summary>
    ''' The Token header is decrypted with the secretKey setting and split on ':' into five fields:
    ''' user id, login name, employee id, creation ticks and a unique id. Any exception returns
    ''' False: a missing Token header makes GetValues throw, and so do a failed decryption, fewer
    ''' than five parts or unparseable ticks.
    ''' </summary>
    Private Function Authorize(actionContext As HttpActionContext) As Boolean
        ' With env set to "dev", every request passes without reading any token.
        If ConfigurationManager.AppSettings("env") = "dev" Then
            Return True
        End If
        Try
            Dim secret As String = ConfigurationManager.AppSettings("secretKey")
            Dim token As String = actionContext.Request.Headers.GetValues("Token").First()
            Dim isAuthorized As Boolean = False
            If Not String.IsNullOrEmpty(token) Then
                Dim tokenText = AES256Encryption.EncryptionLibrary.DecryptText(token, secret)
                Dim tokenParts = tokenText.Split(":")
                Dim UserId As String = tokenParts(0)
                ' Assigned before the expiry and officer checks, so it holds this id even when the
                ' request is then rejected.
                TUsers.userId = UserId
                Dim LoginName As String = tokenParts(1)
                Dim EmployeeId As String = tokenParts(2)
                Dim ticks As Long = Long.Parse(tokenParts(3))
                Dim CreatedDate = New Date(ticks)
                Dim UniqueId As String = tokenParts(4)
                ' Example: a token created at 10:00 with TokenExpiry 30 expires at 10:30, so a
                ' request at 10:31 fails the check below.
                Dim expireTime = DateAdd(DateInterval.Minute, CInt(ConfigurationManager.AppSettings("TokenExpiry")), CreatedDate)
                ' Only a count of exactly 1 passes, so zero matches or duplicate officer rows both
                ' reject.
                If expireTime >= Now AndAlso CheckOfficer(UserId) = 1 Then
                    isAuthorized = True
                Else
                    isAuthorized = False
                End If

            End If
            Return isAuthorized
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts officer rows for the user id that are unlocked and active. Single quotes are doubled
    ''' so the value stays inside the SQL literal. Any failure yields 0.
    ''' </summary>
    Private Function CheckOfficer(Optional ByVal username As String = "") As Integer
        Dim num_rows As Integer = 0
        Try
            Dim _db = New db
            Dim querystr = "select count(username) from LIB_PTOFFICER " _
            & " where USERNAME ='" & Replace(username, "'", "''") & "' and LOCKFLAG = 0 and OFFICERSTATUS = 1"
            num_rows = _db.ExecuteScalar(querystr)
        Catch ex As Exception
            num_rows = 0
        End Try
        Return num_rows
    End Function
End Class
