''' <summary>
''' Builds display text for a serial holding from MARC-style rows: DisplaySerialHoldingNew reads the
''' holding's 853 caption row and its 863–866 rows, and turns each 863–866 row into one
''' HoldingDataDisplay. Captions from the 853 row are stored per subfield code and put in front of
''' the matching values in subfields a, b, k and z. Subfields i and j go through GenSubfield_I,
''' GenSubfield_IJ and MonthDisplay, which treat them as years and months. The language code comes
''' from check008, which runs first because it and the holding query share the StrSQL and db1
''' fields.
''' </summary>
Public Class HoldingDisplay


    Dim StrSQL As String

    Dim db1 As db
    Dim ds As New DataSet

    'สำหรับ Serial
    '============================================================================================
    Public Function DisplaySerialHoldingNew(ByVal bibid As String, ByVal HoldingID As String) As List(Of HoldingDataDisplay)
        Dim strRawI, strRawJ As String
        ' Looked up before the holding query is built, since check008 overwrites the shared StrSQL
        ' field.
        Dim lang As String = check008(bibid)

        Try
            ' Sorting by TAGID puts any 853 row first. Within a tag, rows are ordered by the first
            ' number in SUBFIELD, so "1.100" sorts as 1.1.
            StrSQL = "SELECT TAGID, SUBFIELD FROM LIB_SRLTAGLIST WHERE HOLDINGID ='" & Replace(HoldingID, "'", "''") & "' AND (TAGID in('853','863', '864', '865', '866')) " &
                    "ORDER BY TAGID, TO_NUMBER(UPPER(TRIM(REGEXP_SUBSTR(""SUBFIELD"",'[-+]?[0-9]*\.?[0-9]+'))))"
            'เนื่องจากใน subfield แรก สามารถเป็น 1.100 หรือ หลายๆ Volume ดังนั้นอาจจะพิจารณาระบบย่อย

            db1 = New db
            ds = db1.GetDataset_DatatableName(StrSQL, "HoldingDisplay")
        Catch ex As Exception

        End Try

        Dim holdingList As List(Of HoldingDataDisplay) = New List(Of HoldingDataDisplay)
        If ds IsNot Nothing AndAlso ds.Tables("HoldingDisplay").Rows.Count > 0 Then

            Dim rowIndex As Integer = 0

            Dim DicCode As New Dic

            Dim strA, strB, strI, strJ, strK, strZ As String
            Dim order As String = ""
            ' Captions come only from row 0, and only when that row is an 853. Without it, DicCode
            ' stays empty.
            If ds.Tables("HoldingDisplay").Rows(0).Item(0).ToString Like "853" Then
                ' The {0} quantifier matches zero characters, so the split is on the ChrW(31)
                ' subfield delimiter alone. Each piece keeps its code letter as the first
                ' character.
                Dim r As New System.Text.RegularExpressions.Regex("[" & ChrW(31) & "][0-9a-z]{0}", System.Text.RegularExpressions.RegexOptions.None)
                For Each MatchArrEl As String In r.Split(ds.Tables("HoldingDisplay").Rows(0).Item(1).ToString)
                    If MatchArrEl = "" Then
                        Continue For
                    End If
                    ' Skips captions that contain parentheses after the code, such as chronology
                    ' captions on i and j. The i and j branches below never read DicCode.
                    If MatchArrEl.IndexOf("(") > 0 Or MatchArrEl.IndexOf(")") > 0 Then
                        Continue For
                    End If
                    ' Maps the code letter to its caption. For example, "av." stores "v." under
                    ' "a".
                    DicCode.Add(MatchArrEl.Substring(0, 1), MatchArrEl.Substring(1))
                Next
            End If

            For rowIndex = 0 To ds.Tables("HoldingDisplay").Rows.Count - 1
                strA = ""
                strB = ""
                strI = ""
                strJ = ""
                strK = ""
                strZ = ""
                order = ""
                ' 853 rows match no case, so they produce no output line.
                Select Case ds.Tables("HoldingDisplay").Rows(rowIndex).Item(0).ToString
                    Case "863", "864", "865", "866"

                        Dim holdingText As String = ""
                        Dim r As New System.Text.RegularExpressions.Regex("[" & ChrW(31) & "][0-9a-z]{0}", System.Text.RegularExpressions.RegexOptions.None)
                        For Each MatchArrEl As String In r.Split(ds.Tables("HoldingDisplay").Rows(rowIndex).Item(1).ToString)
                            If MatchArrEl = "" Then
                                Continue For
                            End If
                            ' Subfield 8 is the MARC link and sequence number, not display text.
                            If MatchArrEl.Substring(0, 1) = "8" Then
                                Continue For
                            End If
                            Select Case MatchArrEl.Substring(0, 1).ToLower
                                Case "a"
                                    strA = MatchArrEl.Replace(ChrW(30), "")
                                    ' Replaces the code letter with its caption. With DicCode("a")
                                    ' = "v.", the piece "a12" becomes "v.12 ".
                                    strA = DicCode.Item(strA.Substring(0, 1)) & strA.Substring(1)
                                    strA = strA.Trim & " "
                                Case "b"
                                    strB = MatchArrEl.Replace(ChrW(30), "")
                                    strB = DicCode.Item(strB.Substring(0, 1)) & strB.Substring(1)
                                    strB = strB.Trim & " "
                                Case "i"
                                    ' The raw piece is kept for GenSubfield_IJ, which needs the
                                    ' full year range. strI keeps only the first year.
                                    strRawI = MatchArrEl
                                    strI = MatchArrEl.Replace(ChrW(30), "")
                                    strI = GenSubfield_I(strI.Substring(1))
                                Case "j"
                                    strRawJ = MatchArrEl
                                    strJ = MonthDisplay(MatchArrEl.Substring(1), lang).Trim.Replace(ChrW(30), "")
                                Case "k"
                                    strK = DicCode.Item(MatchArrEl.Substring(0, 1)) & MatchArrEl.Substring(1)
                                    strK = strK.Trim.Replace(ChrW(30), "")
                                Case "z"
                                    strZ = DicCode.Item(MatchArrEl.Substring(0, 1)) & MatchArrEl.Substring(1)
                                    ' The "-- " prefix sets the public note apart from the
                                    ' enumeration text.
                                    strZ = "-- " & strZ.Trim.Replace(ChrW(30), "")
                            End Select

                            ' The sort number comes from the start of subfield a. For "a12-15",
                            ' IndexOf("-") is 3, so Substring(1, 2) gives "12".
                            If MatchArrEl.Substring(0, 1).ToLower Like "a" Then
                                If MatchArrEl.IndexOf("-") > 0 Then
                                    order = MatchArrEl.Substring(1, MatchArrEl.IndexOf("-") - 1)
                                Else
                                    order = MatchArrEl.Substring(1).Replace(ChrW(30), "")
                                End If
                            End If
                        Next


                        Dim holding As HoldingDataDisplay = New HoldingDataDisplay
                        ' A missing or non-numeric subfield a gives No = 1.
                        If Not IsNumeric(order) Then
                            holding.No = 1
                        Else
                            holding.No = order
                        End If


                        ' With both year and month present, they are merged into a date range.
                        ' Otherwise they are simply joined, for example "v.12  2010" when only i
                        ' is present.
                        If strI <> "" And strJ <> "" Then
                            Dim strIJ As String = GenSubfield_IJ(strRawI.Substring(1), strRawJ.Substring(1), lang).Trim() & " "
                            holdingText = strA & strB & strK & " " & strIJ.Replace(ChrW(30), "") & strZ
                        Else
                            'Modify 30/10/56
                            holdingText = strA & strB & strK & " " & strJ.Replace(ChrW(30), "") & strI & strZ
                        End If
                        holding.Subfield = Trim(holdingText)
                        ' Old keeps the unparsed subfield string of the row.
                        holding.Old = ds.Tables("HoldingDisplay").Rows(rowIndex).Item(1).ToString
                        holdingList.Add(holding)

                End Select
                strK = ""
                strZ = ""
            Next

            Return holdingList
        Else
            Return holdingList
        End If
    End Function

    ''' <summary>
    ''' Turns a year value (i) and a month value (j) into one range. With years "2010-2011" and
    ''' months "01-12", the result is month(01) 2010 - month(12) 2011. With one month, that month is
    ''' repeated on both sides. With one year, it gives "m1 - m2 year" or "m year". A dash at index
    ''' 0 is not treated as a range separator.
    ''' </summary>
    Function GenSubfield_IJ(ByVal Subfield_I As String, ByVal Subfield_J As String, ByVal Lang As String) As String
        Dim str As String = ""
        Dim years As New System.Collections.ArrayList
        Dim months As New System.Collections.ArrayList

        If Subfield_J.IndexOf("-") > 0 Then
            months.Add(MonthDisplay(Subfield_J.Substring(0, Subfield_J.IndexOf("-")).Trim, Lang))
            months.Add(MonthDisplay(Subfield_J.Substring(Subfield_J.IndexOf("-") + 1).Trim, Lang))
        Else
            months.Add(MonthDisplay(Subfield_J.Trim, Lang))
        End If

        If Subfield_I.IndexOf("-") > 0 Then
            years.Add(Subfield_I.Substring(0, Subfield_I.IndexOf("-")).Trim)
            years.Add(Subfield_I.Substring(Subfield_I.IndexOf("-") + 1).Trim)

            If Subfield_J.IndexOf("-") > 0 Then
                str = months.Item(0).ToString & " " & years.Item(0).ToString & " - " & months.Item(1).ToString & " " & years.Item(1).ToString
            ElseIf years.Count = 2 And months.Count = 1 Then
                str = months.Item(0).ToString & " " & years.Item(0).ToString & " - " & months.Item(0).ToString & " " & years.Item(1).ToString
            Else
                Throw New Exception("GenSubfield_IJ")
            End If
        Else
            years.Add(Subfield_I.Trim)

            If Subfield_J.IndexOf("-") > 0 Then
                str = months.Item(0).ToString & " - " & months.Item(1).ToString & " " & years.Item(0).ToString
            Else
                str = months.Item(0).ToString & " " & years.Item(0).ToString
            End If
        End If

        Return str
    End Function
    ''' <summary>
    ''' Returns only the part before the first dash. For example, "2010-2011" gives "2010", and
    ''' "2010" stays as it is.
    ''' </summary>
    Function GenSubfield_I(ByVal Subfield_I As String) As String
        Dim str As String = ""
        Dim data As New System.Collections.ArrayList
        If Subfield_I.IndexOf("-") > 0 Then
            data.Add(Subfield_I.Substring(0, Subfield_I.IndexOf("-")).Trim)
            data.Add(Subfield_I.Substring(Subfield_I.IndexOf("-") + 1).Trim)
            str = data.Item(0).ToString
        Else
            data.Add(Subfield_I.Trim)
            str = data.Item(0).ToString
        End If

        Return str
    End Function

    ''' <summary>
    ''' Reads the bibliographic record's 008 field and returns characters 35–37, the MARC language
    ''' code. If the field is shorter than 38 characters, the whole value is returned. If the query
    ''' fails, an empty string is returned.
    ''' </summary>
    Function check008(ByVal bibID As String) As String
        Dim langCode As String = ""


        StrSQL = "Select SUBFIELD FROM LIB_BIBDIRDF WHERE BIBID Like '" & Replace(bibID, "'", "''") & "' AND TAGID LIKE '008'"
        Try
            db1 = New db
            langCode = db1.GetString(StrSQL)
        Catch ex As Exception
        End Try
        If langCode.Length >= 38 Then
            langCode = langCode.Substring(35, 3)
        End If
        check008 = langCode
    End Function

    ''' <summary>
    ''' Converts month codes one piece at a time, splitting on "-", then "/", then ",". Only the
    ''' first separator found in that order is used per pass, so in "01/02-03" the piece "01/02" is
    ''' passed whole. Separators are kept in the output. Thai names are used only when Lang is "tha"
    ''' in any letter case, and English otherwise.
    ''' </summary>
    Function MonthDisplay(ByVal Month As String, ByVal Lang As String) As String
        Dim strMonth As String = ""
        If LCase(Lang) Like "tha" Then
            Try
                While Month <> ""
                    If Month.IndexOf("-") > 0 Then
                        strMonth = strMonth & monthsListTH(Month.Substring(0, Month.IndexOf("-"))) & "-"
                        Month = Month.Substring(Month.IndexOf("-") + 1)
                    ElseIf Month.IndexOf("/") > 0 Then
                        strMonth = strMonth & monthsListTH(Month.Substring(0, Month.IndexOf("/"))) & "/"
                        Month = Month.Substring(Month.IndexOf("/") + 1)
                    ElseIf Month.IndexOf(",") > 0 Then
                        strMonth = strMonth & monthsListTH(Month.Substring(0, Month.IndexOf(","))) & ","
                        Month = Month.Substring(Month.IndexOf(",") + 1)
                    Else
                        strMonth = strMonth & monthsListTH(Month)
                        Month = ""
                    End If
                End While
            Catch ex As Exception
                ' If a lookup throws, the text not yet converted is replaced digit-wise instead.
                ' Seasons 21–24 and months 12, 11 and 10 are replaced before single digits, so
                ' "12" is not split into 1 and 2. "0" is removed last, so "05" becomes the name
                ' for 5.
                strMonth = strMonth & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Month, "21", "Spring"), "22", "Summer"), "23", "Autumn"), "24", "Winter"), "12", "ธันวาคม"), "11", "พฤศจิกายน"), "10", "ตุลาคม"), "9", "กันยายน"), "8", "สิงหาคม"), "7", "กรกฎาคม"), "6", "มิถุนายน"), "5", "พฤษภาคม"), "4", "เมษายน"), "3", "มีนาคม"), "2", "กุมภาพันธ์"), "1", "มกราคม"), "0", "")
            End Try
        Else
            Try
                While Month <> ""
                    If Month.IndexOf("-") > 0 Then
                        strMonth = strMonth & monthsListEN(Month.Substring(0, Month.IndexOf("-"))) & "-"
                        Month = Month.Substring(Month.IndexOf("-") + 1)
                    ElseIf Month.IndexOf("/") > 0 Then
                        strMonth = strMonth & monthsListEN(Month.Substring(0, Month.IndexOf("/"))) & "/"
                        Month = Month.Substring(Month.IndexOf("/") + 1)
                    ElseIf Month.IndexOf(",") > 0 Then
                        strMonth = strMonth & monthsListEN(Month.Substring(0, Month.IndexOf(","))) & ","
                        Month = Month.Substring(Month.IndexOf(",") + 1)
                    Else
                        strMonth = strMonth & monthsListEN(Month)
                        Month = ""
                    End If
                End While
            Catch ex As Exception
                ' Same fallback with English abbreviations. For example, "05" becomes "0May." and
                ' then "May.".
                strMonth = strMonth & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Month, "21", "Spring"), "22", "Summer"), "23", "Autumn"), "24", "Winter"), "12", "Dec."), "11", "Nov."), "10", "Oct."), "9", "Sep."), "8", "Aug."), "7", "Jul."), "6", "Jun."), "5", "May."), "4", "Apr."), "3", "Mar."), "2", "Feb."), "1", "Jan."), "0", "")
            End Try
        End If
        ' Returns the names built so far, plus any fallback text for the rest.
        Return strMonth
    End Function
    'จบการทำ Serial
    '==============================================================================
End Class
