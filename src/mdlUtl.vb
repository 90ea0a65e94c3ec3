' Handles program start-up and shared helpers. initBRAVITRO_LITE locates the settings file by
' probing each drive and fills the global path, log and connection values through readIniFile. It
' then reads a system value through getCTRL, so it must run before ERMS can log or getCTRL can
' connect. getCTRL uses the shared command gcmd and reader grdr and opens the connection itself
' only at program start. ERMS shows errors and appends them to the log, and checkNull substitutes
' null values. setColumnStyle prepares grid columns that saveC1Grid and saveC1GridCSV export after
' a save dialog.
Option Strict Off
Option Explicit On

Imports Npgsql
Imports System.IO
Imports System.Text

Module mdlUtl

    ''' <summary>
    ''' 初期処理
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function initBRAVITRO_LITE(ByVal cmds() As String)
        ' Looks for BRAVITRO_NET.ini, then reads the connection and startup settings from it.
        ' Returns False when the file is not found or any step throws.
        Try
            Dim strDrive As String
            Dim strDBMODE As String

            ' GSTR_PATH is cleared first, so the drive search below always runs, even if an
            ' earlier call had set it.
            gintLogonCode = -1
            GSTR_PATH = ""

            If GSTR_PATH = "" Then
                GSTR_INI = "BRAVITRO_NET.ini"
                ' Drives are tried in the order GetLogicalDrives returns them, and the first one
                ' holding the file in the top-level folder wins. All three log paths are derived
                ' from that folder.
                For Each strDrive In Directory.GetLogicalDrives
                    If File.Exists(strDrive & "BRAVITRO_NET\" & GSTR_INI) Then
                        GSTR_PATH = strDrive & "BRAVITRO_NET\"
                        GSTR_FILE_ERRLOG = GSTR_PATH & "ERROR_LOG.txt"
                        GSTR_FILE_BKUPLOG = GSTR_PATH & "BKUP_LOG.txt"
                        GSTR_FILE_RESTLOG = GSTR_PATH & "REST_LOG.txt"
                        Exit For
                    End If
                Next
            End If
            ' The nested folder layout is tried only when no drive has the top-level folder, and
            ' the same paths are derived from it.
            If GSTR_PATH = "" Then
                For Each strDrive In Directory.GetLogicalDrives
                    If File.Exists(strDrive & "VELDETRA\BRAVITRO_NET\" & GSTR_INI) Then
                        GSTR_PATH = strDrive & "VELDETRA\BRAVITRO_NET\"
                        GSTR_FILE_ERRLOG = GSTR_PATH & "ERROR_LOG.txt"
                        GSTR_FILE_BKUPLOG = GSTR_PATH & "BKUP_LOG.txt"
                        GSTR_FILE_RESTLOG = GSTR_PATH & "REST_LOG.txt"
                        Exit For
                    End If
                Next
            End If
            If GSTR_PATH = "" Then
                MsgBox(GSTR_INI & "がありません。")
                Return False
            End If

            Dim i As Integer
            ' A command-line argument containing ".ini" replaces the file name only after the
            ' search. The default file must therefore still exist for the folder to be found, and
            ' the override is read from that same folder. With several such arguments the last one
            ' wins.
            For i = 0 To cmds.Length - 1
                If InStr(cmds(i), ".ini") <> 0 Then
                    GSTR_INI = cmds(i)
                End If
            Next

            strDBMODE = readIniFile(GSTR_PATH & GSTR_INI, "[DBMODE]").ToUpper

            GSTR_DBSERVER = readIniFile(GSTR_PATH & GSTR_INI, "[DBSERVER]")
            GSTR_DBNAME = readIniFile(GSTR_PATH & GSTR_INI, "[SID]")
            GSTR_DBUSER = readIniFile(GSTR_PATH & GSTR_INI, "[DBUSER]")
            GSTR_PASS = readIniFile(GSTR_PATH & GSTR_INI, "[DBPASS]")

            gBackUpExt = ".backup"
            ' The mode and SQL helper strings are fixed here: gstrDT is a single quote, and
            ' gstrAND is the PostgreSQL string concatenation operator ||.
            GINT_DBMODE = eyDBMode.POSTGRESQL
            gstrDT = "'"
            gstrAND = " || "


            gbooTRN = False

            Dim strPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim strSetup As String = readIniFile(GSTR_PATH & GSTR_INI, "[SETUP_DIR]")
            If strSetup = "" Then
                strSetup = GSTR_PATH
            End If
            If Mid(strSetup, Len(strSetup), 1) <> "\" Then
                strSetup = strSetup & "\"
            End If

            gblKakunin = False
            gstrYoyakuFile = readIniFile(GSTR_PATH & GSTR_INI, "[YOYAKU_FILE]")
            gstrYoyakuFileEnd = readIniFile(GSTR_PATH & GSTR_INI, "[YOYAKU_FILE_END]")

            ' getCTRL needs the connection values read above. It opens and closes the connection
            ' itself while GINT_STATE is still at program start.
            gdtKeijoDT = getCTRL("NITIJI_DT")
            gint1Rmin = 17
            ' Only the exact value "0" turns the exit message off. A missing key reads as "" and
            ' leaves it on.
            If readIniFile(GSTR_PATH & GSTR_INI, "[EXIT_MSG]") = "0" Then
                gbooExitMsg = False
            Else
                gbooExitMsg = True
            End If

            Return True

        Catch ex As Exception
            ' Any exception during start-up returns False silently, with no message or log entry
            ' from ERMS.
            Return False

        End Try

    End Function

    ''' <summary> 
    ''' オブジェクト名に対応するコントロール値を返す
    ''' </summary> 
    ''' <param name="strField">取得するフィールド名</param> 
    Public Function getCTRL(ByVal strField As String) As String
        ' The state is read once, before openDB. Both the open and the closes test this saved
        ' value, so only a connection opened here is closed.
        Dim intInitState As Integer = GINT_STATE

        Try
            If intInitState = eyInitState.PRG_START Then
                openDB()
            End If

            ' strField is placed into the SQL text as a column name, so it must be a valid
            ' MST_SYSTEM column. Only the first row's first column is used.
            gcmd.CommandText = "select " & strField & " from MST_SYSTEM"
            grdr = gcmd.ExecuteReader

            ' No row and a null value both give "". Otherwise the value is converted to String
            ' implicitly under Option Strict Off.
            If grdr.Read() Then
                If Not IsDBNull(grdr(0)) Then
                    getCTRL = grdr(0)
                Else
                    getCTRL = ""
                End If
            Else
                getCTRL = ""
            End If

            ' The shared reader must be closed before gcmd can run another command on the same
            ' connection.
            If Not IsNothing(grdr) Then
                grdr.Close()
            End If

            If intInitState = eyInitState.PRG_START Then
                closeDB()
            End If

        Catch ex As Exception
            ' Closes the reader and the connection this call opened, then returns "".
            If Not IsNothing(grdr) Then grdr.Close()
            If intInitState = eyInitState.PRG_START Then
                closeDB()
            End If
            getCTRL = ""

        End Try
    End Function

    ''' <summary>
    ''' エラーログファイルを出力する
    ''' </summary>
    ''' <param name="exEX"></param>
    ''' <param name="strSQL"></param>
    ''' <remarks></remarks>
    Public Sub ERMS(ByVal exEX As System.Exception, Optional ByVal strSQL As String = "", Optional ByVal blMess As Boolean = True)
        Try
            ' With blMess False and SQL text, only the SQL is shown. Otherwise an empty strSQL
            ' shows the message and stack trace, and a non-empty one prefixes them with the SQL.
            ' ERMS(ex, "", False) still shows message and stack trace, because the ElseIf tests
            ' strSQL alone.
            If blMess = False And strSQL <> "" Then
                MsgBox(strSQL)
            ElseIf strSQL = "" Then
                MsgBox(exEX.Message & ControlChars.CrLf & exEX.StackTrace, MsgBoxStyle.Exclamation, "System Error")
            Else
                MsgBox(strSQL & ControlChars.CrLf & exEX.Message & ControlChars.CrLf & exEX.StackTrace, MsgBoxStyle.Exclamation, "System Error")
            End If

            'ERROR_LOG用のstreamWriterの変数を宣言し、
            'インスタンスを生成する

            Dim streamWriter As StreamWriter = New StreamWriter(GSTR_FILE_ERRLOG, True, GSJIS_ENC)
            Dim strText As String
            ' Each entry is appended as a timestamp line, then message, stack trace and SQL, then
            ' a blank line. GSTR_FILE_ERRLOG must already be set by initBRAVITRO_LITE.
            strText = Format(Now, "yyyy/MM/dd HH:mm:ss") & vbCrLf
            strText &= exEX.Message
            strText &= exEX.StackTrace
            strText &= strSQL & vbCrLf & vbCrLf
            'ファイルの最後尾に追記するようにテキストを書き込む
            streamWriter.Write(strText)
            'ストリームを閉じる
            streamWriter.Close()

        Catch ex As Exception
            ' A failure while showing or logging is reported only by its own message, so it never
            ' re-enters ERMS.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''  フィールド値がnull(空白)かを判定し
    ''' Nullの場合、規定の値に変換
    ''' </summary>
    ''' <param name="objValue">入力値</param>
    ''' <param name="objNullValue">Null値の場合に変換する値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function checkNull(ByVal objValue As Object, ByVal objNullValue As Object)
        Try
            ' DBNull and Nothing both yield objNullValue. So checkNull(DBNull.Value, 0) returns 0,
            ' while checkNull("", 0) returns "" unchanged.
            If IsDBNull(objValue) Then
                checkNull = objNullValue
                Exit Function
            End If

            If IsNothing(objValue) Then
                checkNull = objNullValue
            Else
                checkNull = objValue
            End If

        Catch ex As Exception
            Call ERMS(ex)
            Exit Function
        End Try
    End Function


    ''' <summary>
    ''' iniファイルからの読み込み処理
    ''' </summary>
    ''' <param name="FilePath">iniファイル名</param>
    ''' <param name="str">取得したい設定内容の先頭にある項目名</param>
    ''' <returns>取得した設定内容</returns>
    ''' <remarks></remarks>
    Public Function readIniFile(ByVal FilePath As String, ByVal str As String) As String
        '変数宣言
        Dim r As StreamReader
        ' ret stays "" when the key is never found or no value line follows it.
        Dim ret As String = ""
        Dim flg As Boolean
        Dim tmp As String

        Try

            'ファイルのオープン
            r = New StreamReader(FilePath, GSJIS_ENC)

            'ファイルを最後まで読み込む
            Do While r.Peek() > -1

                'ファイルを一行毎に読み込む
                tmp = r.ReadLine()

                'プロパティ名と一致するかどうか
                If InStr(tmp, str) <> 0 Then
                    ' The key matches as a substring anywhere in a line, and the first such line
                    ' wins. The brackets matter: "[YOYAKU_FILE]" does not match the line
                    ' "[YOYAKU_FILE_END]".
                    flg = True
                    Exit Do
                End If

            Loop

            'プロパティ名と等しい場合、その値を取得
            If flg = True Then

                '次の行から値の入っている行までループ(コメント行をスキップ)
                Do While r.Peek() > -1

                    '一行読み込み
                    tmp = r.ReadLine()

                    ' Lines starting with ' are skipped as comments, and the first other line,
                    ' even a blank one, is the value. For example, the key line, then "' note",
                    ' then "abc" returns "abc".
                    If Left(tmp, 1) <> "'" Then
                        ret = tmp
                        Exit Do
                    End If

                Loop

            End If
            r.Close()

            'メソッドの戻り値にret変数の値を代入する
            Return ret

        Catch ex As Exception
            ' ERMS reports the error, and the function then returns Nothing rather than "".
            ERMS(ex)
        End Try
    End Function


    Public Sub setColumnStyle(ByVal dgTarget As C1.Win.C1FlexGrid.C1FlexGrid, _
                              ByVal strName As String, _
                              ByVal strCaption As String, _
                              ByVal TypType As System.Type, _
                              ByVal intWidth As Integer, _
                              Optional ByVal strFormat As String = "", _
                              Optional ByVal c1Align As C1.Win.C1FlexGrid.TextAlignEnum = _
                               CType(-1, C1.Win.C1FlexGrid.TextAlignEnum))

        Try
            Dim c1Col As C1.Win.C1FlexGrid.Column
            Dim strTypeName As String

            ' An existing column of that name is reused, so repeated calls restyle it rather than
            ' add a duplicate.
            c1Col = dgTarget.Cols(strName)
            If IsNothing(c1Col) Then
                c1Col = dgTarget.Cols.Add
                c1Col.Name = strName
            End If
            c1Col.Caption = strCaption

            c1Col.TextAlignFixed = C1.Win.C1FlexGrid.TextAlignEnum.CenterTop
            c1Col.DataType = TypType
            c1Col.Width = intWidth
            ' A width of 0 hides the column, and because both exports pass VisibleOnly, such
            ' columns are left out of saved files.
            If intWidth = 0 Then
                c1Col.Visible = False
            Else
                c1Col.Visible = True
            End If
            If strFormat <> "" Then
                c1Col.Format = strFormat
            End If
            ' -1 is the sentinel for "no alignment given". Then DATETIME and DATE type names
            ' center, STRING left-aligns, and anything else, e.g. Decimal or Int32, right-aligns.
            If c1Align = CType(-1, C1.Win.C1FlexGrid.TextAlignEnum) Then
                strTypeName = TypType.Name.ToUpper
                Select Case strTypeName
                    Case "DATETIME", "DATE"
                        c1Col.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterTop
                    Case "STRING"
                        c1Col.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftTop
                    Case Else
                        c1Col.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.RightTop
                End Select
            Else
                c1Col.TextAlign = c1Align
            End If

        Catch ex As Exception
            ERMS(ex)
        End Try
    End Sub

    '2017/06/27 タイトル　エクセル・CSV保存　名称変更対応
    ''' <summary>
    ''' C1フレックスグリッド Excel保存
    ''' </summary>
    ''' <param name="dg"></param>
    Public Sub saveC1Grid(ByVal dg As C1.Win.C1FlexGrid.C1FlexGrid, ByVal Title As String)
        Dim sfd As SaveFileDialog = New SaveFileDialog
        Dim i As Integer
        Dim cnt As Integer
        cnt = 0

        Try
            ' The default name is Title, then a yyyyMMddHHmmss timestamp, then .xlsx, so repeated
            ' saves get names distinct to the second.
            sfd.FileName = Title & Now.ToString("yyyyMMddHHmmss") & ".xlsx"

            'デスクトップを取得
            sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

            'ファイルのフィルター情報を設定
            sfd.Filter = "エクセルファイル(*.xlsx)|*.xlsx"

            'ファイルダイアログのタイトル設定
            sfd.Title = "保存先のファイルを選択してください"

            'ファイルダイアログを復元するかどうかの設定
            sfd.RestoreDirectory = True

            'ダイアログボックスを表示する
            If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then

                For i = 0 To dg.Cols.Count - 1 '列数 
                    '非表示の列はスキップさせる

                    If dg.Cols(cnt).Visible Then
                        cnt = cnt + 1
                    End If
                Next

                ' Fixed rows are included and visible columns are written as displayed, with
                ' merged ranges kept. The grid's printer settings are also passed to the workbook.
                ' Cancelling the dialog skips saving and shows no message.
                dg.SaveExcel(sfd.FileName, "data", _
                             C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells Or _
                             C1.Win.C1FlexGrid.FileFlags.VisibleOnly Or _
                             C1.Win.C1FlexGrid.FileFlags.AsDisplayed Or _
                             C1.Win.C1FlexGrid.FileFlags.LoadMergedRanges Or _
                             C1.Win.C1FlexGrid.FileFlags.SaveMergedRanges, _
                             dg.PrintParameters.PrintDocument.PrinterSettings)

                MsgBox("保存しました。")

            End If
        Catch ex As System.Exception
            ' A failure shows a short message, followed by the full ERMS report and log entry.
            MsgBox("保存に失敗しました。")
            ERMS(ex)
        End Try
    End Sub

    Public Sub saveC1GridCSV(ByVal dg As C1.Win.C1FlexGrid.C1FlexGrid, ByVal Title As String)
        Dim sfd As SaveFileDialog = New SaveFileDialog
        Try
            sfd.FileName = Title & Now.ToString("yyyyMMddHHmmss") & ".csv"

            'デスクトップを取得
            sfd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)

            'ファイルのフィルター情報を設定
            sfd.Filter = "CSVファイル(*.csv)|*.csv"

            'ファイルダイアログのタイトル設定
            sfd.Title = "保存先のファイルを選択してください"

            'ファイルダイアログを復元するかどうかの設定
            sfd.RestoreDirectory = True

            'ダイアログボックスを表示する
            If sfd.ShowDialog() = Windows.Forms.DialogResult.OK Then

                ' Uses the same flags as the Excel export, but writes comma-separated text encoded
                ' with code page 932.
                dg.SaveGrid(sfd.FileName, C1.Win.C1FlexGrid.FileFormatEnum.TextComma, _
                            C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells Or _
                            C1.Win.C1FlexGrid.FileFlags.VisibleOnly Or _
                            C1.Win.C1FlexGrid.FileFlags.AsDisplayed Or _
                            C1.Win.C1FlexGrid.FileFlags.LoadMergedRanges Or _
                            C1.Win.C1FlexGrid.FileFlags.SaveMergedRanges, _
                            Encoding.GetEncoding(932))
                MsgBox("保存しました。")

            End If
        Catch ex As System.Exception
            MsgBox("保存に失敗しました。")
            ERMS(ex)
        End Try
    End Sub

End Module
