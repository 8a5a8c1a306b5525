''' <summary>
''' Three colours for a call number, set by getBarColor2 from the call number's leading digits.
''' </summary>
Public Class CallNoFormat
    Public Property cnColor1 As System.Drawing.Color
    Public Property cnColor2 As System.Drawing.Color
    Public Property cnColor3 As System.Drawing.Color
End Class
