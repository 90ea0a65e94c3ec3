' Creates a database view only when it does not yet exist, using the shared command gcmd. The
' caller's connection is left as it was: it is opened only if GINT_STATE was 0 on entry, and then
' closed again, even on error.
Partial Module mdlCheckTable

    Public Sub CheckView(ByVal strViewName As String)
        Dim str As String
        Dim oldState As Integer

        ' The state is saved first so a caller that already had the connection open keeps it open.
        oldState = GINT_STATE
        Try

            If oldState = 0 Then
                openDB()
            End If

            If ViewExist(strViewName) = False Then
                ' Only "MST_KKK_RENRAKU" has a definition here, so any other missing view name is
                ' skipped without error.
                Select Case strViewName
                    Case "MST_KKK_RENRAKU"

                        str = "create view MST_KKK_RENRAKU as"
                        str = str & " select"
                        str = str & "   KOKYAKU_CODE"
                        ' Removes every non-digit run, so "03-1234-5678" becomes "0312345678".
                        str = str & " , regexp_replace(TEL_NO , '[^0-9]+' , '' , 'g') as RENRAKUSAKI"
                        str = str & " , 0 as SORT_INDEX"
                        str = str & " , 'TEL' as BIKO"
                        str = str & " from"
                        str = str & "    MST_KOKYAKU"
                        str = str & " where"
                        str = str & "    not TEL_NO is null"
                        str = str & "    and TEL_NO <> ''"
                        str = str & " union all"
                        str = str & " select"
                        str = str & "   KOKYAKU_CODE"
                        str = str & " , regexp_replace(TEL_NO_KEITAI , '[^0-9]+' , '' , 'g') as RENRAKUSAKI"
                        ' Landline rows get 0 and mobile rows get 1, so callers can list a
                        ' customer's landline first.
                        str = str & " , 1 as SORT_INDEX"
                        str = str & " , 'MOB' as BIKO"
                        str = str & " from"
                        str = str & "    MST_KOKYAKU"
                        str = str & " where"
                        str = str & "    not TEL_NO_KEITAI is null"
                        str = str & "    and TEL_NO_KEITAI <> '';"

                        gcmd.CommandText = str
                        gcmd.ExecuteNonQuery()

                End Select
            End If

            If oldState = 0 Then
                closeDB()
            End If

        Catch ex As Exception
            ' The connection is closed before the error goes to ERMS.
            If oldState = 0 Then closeDB()
            ERMS(ex, "", True)

        End Try
    End Sub
End Module
