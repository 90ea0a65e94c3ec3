' Builds SQL WHERE fragments for phone-number searches and runs start-up maintenance on the
' PostgreSQL database. whereLikeTel turns a typed number into a chain of OR-ed LIKE or equality
' tests over the given columns. It picks the form from the global DB mode, the optional flag and
' the logged-on user code. dbCheck opens the shared connection only when GINT_STATE shows none is
' open. It then, as its flags request, rebuilds sequences, vacuums, and adds missing columns,
' indexes and a view through dbCheckMeisai and helpers.
Option Strict Off
Option Explicit On
Imports Npgsql
Imports System.Data.OleDb

Partial Public Module mdlDBUtil

#Region "TEL検索条件"

    ''' <summary>
    ''' 電話番号の検索条件を作成する
    ''' </summary>
    ''' <param name="strSerchTelNum">検索する電話番号</param>
    ''' <param name="strFields">対象フィールド</param>
    ''' <param name="booMDBPalcard"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function whereLikeTel(strSerchTelNum As String, _
                                  strFields() As String, _
                                  Optional booMDBPalcard As Boolean = False) As String
        Try
            Dim intCh As Integer
            Dim strPercentPattern As String
            Dim strAsteriskPattern As String
            Dim wkSearchTel As String
            ' Starting with the always-false 1 = 0 lets every later term be appended as " or ..."
            ' with no first-term special case. With no fields and no contact clause the result is
            ' "(1 = 0 )", which matches no row.
            Dim strRet As String = "(1 = 0 "
            ' Hyphens are stripped, so "03-1234" becomes "031234". Single quotes are removed
            ' because the value is placed directly inside SQL literals below.
            wkSearchTel = Trim(strSerchTelNum.Replace("-", "").Replace("'", ""))

            '2017/03/31 連絡先　TEL・FAX追加
            If gblKOKYAKU_RENRAKU Then
                ' The table alias is the first field's prefix before the dot, so "KKK.TEL1" gives
                ' KKK. With no fields KKK is assumed, and the contact subquery is skipped when the
                ' alias is TLK.
                If If(strFields.Length = 0, "KKK", strFields(0).Split(".")(0)) <> "TLK" Then
                    strRet += " or exists (select 1 from mst_kokyaku_syozoku syo where "
                    strRet += If(strFields.Length = 0, "KKK", strFields(0).Split(".")(0))
                    strRet += ".KOKYAKU_CODE = syo.KOKYAKU_CODE1 "
                    strRet += " and replace(syo.KOKYAKU_CODE2,'-','') = '" & wkSearchTel & "') "
                End If
            End If

            If (GINT_DBMODE = eyDBMode.INTEGRATED_MODE) Or (booMDBPalcard = True) Then 'INTEGRATED_MODE
                strPercentPattern = ""
                strAsteriskPattern = ""
                ' Every digit but the last is followed by a wildcard, so "031234" yields
                ' 0%3%1%2%3%4 and 0*3*1*2*3*4. These match the digits in order with any
                ' characters, such as hyphens, between them, under either the % or the * wildcard
                ' syntax.
                For intCh = 1 To Len(wkSearchTel)
                    If intCh = Len(wkSearchTel) Then
                        strPercentPattern = strPercentPattern & Mid(wkSearchTel, intCh, 1)
                        strAsteriskPattern = strAsteriskPattern & Mid(wkSearchTel, intCh, 1)
                    Else
                        strPercentPattern = strPercentPattern & Mid(wkSearchTel, intCh, 1) & "%"
                        strAsteriskPattern = strAsteriskPattern & Mid(wkSearchTel, intCh, 1) & "*"
                    End If
                Next
                ' Each field gets two LIKE terms, one per pattern. Field names are used as given,
                ' so they must already carry any alias.
                For intCh = 0 To strFields.Length - 1
                    '2017/03/31 連絡先　TEL・FAX追加
                    strRet += " or "
                    strRet += strFields(intCh) & " like '" & strPercentPattern & "'"
                    strRet += " or " & strFields(intCh) & " like '" & strAsteriskPattern & "'"
                Next
            Else
                For intCh = 0 To strFields.Length - 1
                    '2017/03/31 連絡先　TEL・FAX追加
                    strRet += " or "
                    ' The match style depends on gintUserID: 19 finds the number anywhere in the
                    ' hyphen-free column, and 32 does a suffix match for 4 to 9 digits, e.g.
                    ' "1234" becomes like '%1234'. All other users need an exact hyphen-free
                    ' match.
                    Select Case gintUserID
                        Case 19
                            strRet += "replace(" & strFields(intCh) & ",'-','') like '%" & wkSearchTel & "%'"
                        Case 32
                            If wkSearchTel.Length >= 4 And wkSearchTel.Length <= 9 Then
                                strRet += "replace(" & strFields(intCh) & ",'-','') like '%" & wkSearchTel & "'"
                            Else
                                strRet += "replace(" & strFields(intCh) & ",'-','') = '" & wkSearchTel & "'"
                            End If
                        Case Else
                            strRet += "replace(" & strFields(intCh) & ",'-','') = '" & wkSearchTel & "'"
                    End Select
                Next
            End If
            ' Closes the parenthesis opened by "(1 = 0 ", so the fragment can be AND-ed into a
            ' larger WHERE clause as one unit.
            strRet += ")"
            whereLikeTel = strRet
        Catch ex As Exception
            ' After ERMS reports the error, the function returns Nothing, so a caller gets no
            ' filter text.
            ERMS(ex)
        End Try
    End Function

#End Region

#Region "DB安定化(postgreSql)"

    ''' <summary>
    ''' DB安定化(postgreSql)
    ''' </summary>
    ''' <param name="booUpSeq"></param>
    ''' <param name="booVacuum"></param>
    ''' <param name="booInit"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function dbCheck(booUpSeq As Boolean, _
                             booVacuum As Boolean, _
                             booInit As Boolean) As Boolean
        ' The connection is opened here only when none is open, and then closed again.
        Dim intState As Integer = GINT_STATE

        Try
            ' intState was read before openDB, so the closes below still know whether this call
            ' owns the connection. A caller's open connection is left open.
            If intState = 0 Then Call openDB()

            'シーケンス再作成
            If booUpSeq Then Call updateSequence()

            'バキューム
            If booVacuum Then
                ' PostgreSQL refuses VACUUM inside a transaction block, so gcmd must not be in an
                ' open transaction when booVacuum is set.
                gcmd.CommandText = "vacuum"
                gcmd.ExecuteNonQuery()
            End If

            '項目追加・インデックス作成・ビュー作成
            If booInit Then
                ' Any exception in these three steps skips the remaining ones and goes to the
                ' handler, which returns False.
                Call dbCheckMeisai()
                Call checkIndex()
                Call CheckView("MST_KKK_RENRAKU")
            End If

            If intState = 0 Then Call closeDB()
            Return True

        Catch ex As Exception
            ' Only a connection opened by this call is closed before reporting. Because strSQL is
            ' empty, the report shows the exception message and stack trace.
            If intState = 0 Then Call closeDB()
            Call ERMS(ex, "", True)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Passes matching name and type arrays to ColExistAdd once per listed table. Groups of columns
    ''' are rebuilt between calls.
    ''' </summary>
    Private Sub dbCheckMeisai()
        Dim fldName() As String
        Dim fldTYP() As String
        Try
            fldName = {"SEX_AD_CH_KBN", _
             "RYORI_RANK"}
            fldTYP = New String() {"Int", _
                    "Int"}

            Call ColExistAdd("TRN_RYOSYU_MEISAI", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_MEISAI_REV", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_TAIZAI", fldName, fldTYP)
            Call ColExistAdd("WRK_PRT_RYOSYU_MEISAI", fldName, fldTYP)

            fldName = {"WARIBIKI_RITU", _
                     "WARIBIKI_TANKA", _
                     "WARIBIKI_KINGAKU", _
                     "RYOSYU_INDEX"}
            fldTYP = New String() {"Int", _
                     "Int", _
                     "Int", _
                     "Int"}
            Call ColExistAdd("TRN_RYOSYU_MEISAI", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_MEISAI_REV", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_TAIZAI", fldName, fldTYP)
            Call ColExistAdd("WRK_PRT_RYOSYU_MEISAI", fldName, fldTYP)

            ' TRN_YOYAKU_MEISAI receives the same first three columns as the group above but not
            ' RYOSYU_INDEX, so the arrays are rebuilt without it.
            fldName = {"WARIBIKI_RITU", _
                     "WARIBIKI_TANKA", _
                     "WARIBIKI_KINGAKU"}
            fldTYP = New String() {"Int", _
                    "Int", _
                    "Int"}
            Call ColExistAdd("TRN_YOYAKU_MEISAI", fldName, fldTYP)

            fldName = {"PACK_CODE", _
                     "SET_CODE", _
                     "RIYO_KBN_MEISAI", _
                     "SEIKYU_KBN", _
                     "SEIKYU_CODE"}
            fldTYP = New String() {"Int", _
                    "Int", _
                    "Int", _
                    "Int", _
                    "Int"}
            Call ColExistAdd("TRN_YOYAKU_MEISAI", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_MEISAI", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_MEISAI_REV", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_TAIZAI", fldName, fldTYP)
            Call ColExistAdd("WRK_PRT_RYOSYU_MEISAI", fldName, fldTYP)

            fldName = {"KEIRO_CODE"}
            fldTYP = New String() {"Int"}
            Call ColExistAdd("TRN_RYOSYU_KIHON", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_KIHON_REV", fldName, fldTYP)
            Call ColExistAdd("WRK_PRT_RYOSYU_KIHON", fldName, fldTYP)

            fldName = {"KOKYAKU_NAME_KANA"}
            fldTYP = New String() {"String"}
            Call ColExistAdd("TRN_RYOSYU_KIHON", fldName, fldTYP)
            Call ColExistAdd("TRN_YOYAKU_KIHON", fldName, fldTYP)
            Call ColExistAdd("TRN_RYOSYU_KIHON_REV", fldName, fldTYP)
            Call ColExistAdd("WRK_PRT_RYOSYU_KIHON", fldName, fldTYP)

        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace, so dbCheck's handler
            ' reports the real failure point.
            Throw
        End Try
    End Sub

#End Region

End Module
