' Keeps application settings in a text file in code page 932, where each bracketed key line is
' followed by its value line, and turns that file into DataSet-backed XML. The parameterless
' constructor builds the file location from the user's application-data folder and the executable
' name, then creates the folder and seeds default keys through setVal when the file is absent.
' getVal and setVal each open, scan and close the file on every call, and getVal adds a missing
' key through setVal, so a read can also write. txtToXML and createFormSizeXML each add a
' fixed-name table to the one shared DataSet and write XML beside the settings file. Each can
' therefore run once per instance, and whichever runs second also writes the table left by the
' first.
Imports System.IO

Public Class INIT
    Dim mstrFilePath As String ' [ini]ファイル名
    ''' <summary>
    ''' Shared by txtToXML and createFormSizeXML, which each add a table to it; WriteXml in either
    ''' writes every table added so far, and Dispose releases it.
    ''' </summary>
    Dim ds As System.Data.DataSet

    Sub New()
        Dim sPath As String
        Dim sFName As String
        Dim sFullPath As String
        ' アプリケーションのフルパスを取得する
        sPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        ' The path is upper-cased so the ".EXE" suffix is removed whatever its original case; e.g.
        ' C:\Apps\Tool.exe gives TOOL, and the file becomes TOOL\TOOL.ini under the
        ' application-data folder.
        sFullPath = System.Reflection.Assembly.GetExecutingAssembly().Location.ToUpper
        sFName = IO.Path.GetFileName(sFullPath).Replace(".EXE", "")
        sPath = sPath & "\" & sFName
        FilePath = sPath & "\" & sFName & ".ini"
        ds = New DataSet("BRAVITRO21")
        ' The folder must exist before setVal opens a StreamWriter on a file inside it.
        If Not System.IO.Directory.Exists(sPath) Then
            System.IO.Directory.CreateDirectory(sPath)
        End If
        ' Defaults are written only when the file is absent; each setVal call rereads and rewrites
        ' the whole file, appending a key line and a value line because the key is not there yet.
        If Not File.Exists(sPath & "\" & sFName & ".ini") Then
            setVal("[DBMODE]", "postgres")
            setVal("[DBSERVER]", "localhost")
            setVal("[SID]", "BRAVITRO")
            setVal("[DBUSER]", "BRAVITRO")
            setVal("[DBPASS]", "<DB_PASSWORD>")
        End If
    End Sub

    ''' <summary>
    ''' Only stores the given path; it neither creates a folder nor seeds defaults, so getVal on a
    ''' missing file throws from the StreamReader and the catch rethrows it.
    ''' </summary>
    Sub New(ByVal strFilePath As String)

        Try
            mstrFilePath = strFilePath
            ds = New DataSet("BRAVITRO21")
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Sub Dispose()
        ds.Dispose()
    End Sub

    ' プロパティの宣言
    Public Property FilePath() As String
        Get
            Return mstrFilePath
        End Get

        Set(ByVal Value As String)
            mstrFilePath = Value
        End Set
    End Property

    Function getVal(ByVal strKey As String) As String
        Dim SR As StreamReader
        Dim SR_str As String
        Dim bKey As Boolean = False

        Try
            SR = New StreamReader(FilePath, System.Text.Encoding.GetEncoding(932))  '[ini]ファイルオープン

            getVal = "" '関数に""を返す

            '---------- [ini]ファイルを1行ずつ読み込んで検索する
            While SR.Peek() > -1 'テキストの終端を調べる
                SR_str = SR.ReadLine
                ' A plain substring test: the first line containing the key anywhere counts as the
                ' key line.
                If InStr(SR_str, strKey) <> 0 Then
                    bKey = True

                    Exit While
                End If
            End While

            '---------- キー値がファイル中にあった時の処理
            If bKey Then
                'キー値より下の次のセクションまで読み込む
                While SR.Peek() > -1 'テキストの終端を調べる
                    SR_str = SR.ReadLine
                    '読み込んだ行がコメントアウトでない場合
                    If Not Left(SR_str, 1) = "'" Then
                        '関数へキー値に対応する値を返す
                        getVal = SR_str
                        Exit While
                    End If
                End While

            Else
                'キー値がファイル中から見つからなかったとき、セクションのみ書きこむ
                SR.Close()
                ' The reader is closed first because setVal reopens and overwrites the same file;
                ' the key is appended with an empty value line, and the caller still gets an empty
                ' string.
                setVal(strKey, "")

            End If
            SR.Close()

        Catch ex As Exception
            If Not IsNothing(SR) Then SR.Close()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the whole file in memory and then overwrites it: the first line containing the key
    ''' is kept, the line directly after it is replaced by the new value whatever it held, and every
    ''' other line is copied unchanged.
    ''' </summary>
    Sub setVal(ByVal strKey As String, ByVal strValue As String)
        Dim SR As StreamReader  'テキスト読み込み用
        Dim SR_str As String    '以下同じ
        Dim SW As StreamWriter  'テキスト書き込み用
        Dim SW_str As String = ""

        Dim bIniSection As Boolean = False

        Try
            If System.IO.File.Exists(FilePath) Then
                SR = New StreamReader(FilePath, System.Text.Encoding.GetEncoding(932))
                While SR.Peek() > -1
                    SR_str = SR.ReadLine
                    ' Once the key has been handled, the remaining lines are copied through, so
                    ' later lines that contain the key are left alone.
                    If bIniSection Then
                        SW_str = SW_str & SR_str & vbCrLf
                    ElseIf Not bIniSection Then
                        If InStr(SR_str, strKey) Then
                            SW_str = SW_str & SR_str & vbCrLf
                            ' Reads and drops the old value line; if the key was the last line,
                            ' this returns Nothing and the new value is still written after the
                            ' key.
                            SR_str = SR.ReadLine
                            SW_str = SW_str & strValue & vbCrLf
                            'キー値をファイル中に発見したら、キー情報を削除し、ボリューム値を入れてから再び書き込む
                            bIniSection = True
                        Else
                            SW_str = SW_str & SR_str & vbCrLf
                        End If
                    End If
                End While
                SR.Close()
            Else
                SW_str = ""
            End If
            ' Key not found, or no file yet: the key and value are appended as two new lines. E.g.
            ' a file holding [SID] and A, given setVal("[DBUSER]","B"), ends as [SID], A,
            ' [DBUSER], B.
            If bIniSection = False Then
                SW_str = SW_str & strKey & vbCrLf
                SW_str = SW_str & strValue & vbCrLf
            End If

            'ファイルに書き込み・ディスポーズ
            SW = New StreamWriter(FilePath, False, System.Text.Encoding.GetEncoding(932))
            SW.Write(SW_str)
            SW.Close()
        Catch ex As Exception
            Throw
        End Try

    End Sub

    '-------------------------------------------------------------------------------
    '   機      能    iniファイルの中身をXML配置して保存する
    '   返      値    なし
    '   引      数    なし
    '-------------------------------------------------------------------------------
    Sub txtToXML()
        Dim SR As StreamReader  'テキスト読み込み用
        Dim SR_str As String    '以下同じ
        Dim strColumnName As String
        Dim drA As DataRow
        Dim dt As DataTable

        Try
            ' A second table named TBL_INIT in the same DataSet throws, so this runs once per
            ' instance.
            dt = ds.Tables.Add("TBL_INIT")
            '列項目生成（テーブル作成時はセクションの値とする）
            '列項目を作成する
            SR = New StreamReader(FilePath, System.Text.Encoding.GetEncoding(932)) '[ini]ファイルオープン
            ' First pass: each line of three or more characters that starts with [ and ends with ]
            ' becomes a String column; e.g. [DBUSER] gives column DBUSER. A repeated section name
            ' throws when its column is added.
            While SR.Peek() > -1 'テキストの終端を調べる
                SR_str = SR.ReadLine
                If SR_str.Length > 2 Then
                    '読み込んだ行がセクションの場合
                    If Mid(SR_str, 1, 1) = "[" And Mid(SR_str, SR_str.Length, 1) = "]" Then
                        strColumnName = Mid(SR_str, 2, SR_str.Length - 2)
                        dt.Columns.Add(strColumnName, GetType(String))
                    End If
                End If
            End While
            SR.Close()

            ' All settings go into a single row.
            drA = dt.NewRow

            SR = New StreamReader(FilePath, System.Text.Encoding.GetEncoding(932)) '[ini]ファイルオープン
            While SR.Peek() > -1 'テキストの終端を調べる
                SR_str = SR.ReadLine
                ' A section line sets the pending column. The next non-section line fills it and
                ' clears the name, so only the first line after each section is stored, comment or
                ' not. Lines before the first section are ignored because a Nothing name compares
                ' equal to "".
                If SR_str.Length > 2 AndAlso (Mid(SR_str, 1, 1) = "[" And Mid(SR_str, SR_str.Length, 1) = "]") Then
                    strColumnName = Mid(SR_str, 2, SR_str.Length - 2)
                ElseIf strColumnName <> "" Then
                    drA(strColumnName) = SR_str
                    strColumnName = ""
                End If
            End While
            dt.Rows.Add(drA)

            SR.Close()

            ' E.g. TOOL.ini gives TOOL.xml for the data and TOOLS.xml for the schema.
            ds.WriteXml(FilePath.Replace(".ini", ".xml"))
            ds.WriteXmlSchema(FilePath.Replace(".ini", "S.xml"))
        Catch ex As Exception
            If Not IsNothing(SR) Then SR.Close()
            ERMS(ex, "", True)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' TELRIREL.iniからフォームサイズデータをXMLファイルへ移行する
    ''' </summary>
    ''' <remarks></remarks>
    Sub createFormSizeXML()
        Dim SR As StreamReader  'テキスト読み込み用
        Dim SR_str As String    '以下同じ
        Dim SW As StreamWriter
        Dim SW_str As String    '以下同じ
        Dim dt As DataTable
        Dim iInitTag As Integer = -1
        Dim iValue As Integer = -1
        Dim dr As DataRow
        Dim dvForm As DataView
        Dim strFilePath As String

        Try
            dt = ds.Tables.Add("FORM_SIZE")
            ' Column order matters: the iInitTag values 1 to 8 set below are column indexes, e.g.
            ' 3 is FORM_HEIGHT, and index 0, FORM_NUM, is the primary key.
            dt.Columns.Add("FORM_NUM", GetType(Integer))
            dt.Columns.Add("FORM_MAXIMIZED", GetType(Integer))
            dt.Columns.Add("FORM_WIDTH", GetType(Integer))
            dt.Columns.Add("FORM_HEIGHT", GetType(Integer))
            dt.Columns.Add("FORM_LOCATION_X", GetType(Integer))
            dt.Columns.Add("FORM_LOCATION_Y", GetType(Integer))
            dt.Columns.Add("FORM_UDPER", GetType(Double))
            dt.Columns.Add("FORM_LRPER", GetType(Double))
            dt.Columns.Add("FORM_PER3", GetType(Double))
            dt.PrimaryKey = New DataColumn() {dt.Columns("FORM_NUM")}

            strFilePath = GSTR_PATH & GSTR_INI
            ' The copy is named in the yyyyMMdd_HHmmss.ini pattern inside GSTR_PATH; File.Copy
            ' throws if that name already exists, so two runs within the same second fail here.
            System.IO.File.Copy(strFilePath, GSTR_PATH & Now.ToString("yyyyMMdd_HHmmss") & ".ini")
            SR = New StreamReader(FilePath.Replace(".xml", ".ini"), System.Text.Encoding.GetEncoding(932)) '[ini]ファイルオープン
            iInitTag = -1
            iValue = -1
            SW_str = ""
            While SR.Peek() > -1 'テキストの終端を調べる
                SR_str = SR.ReadLine
                If iInitTag = -1 Then
                    ' Section names carry the form number before the suffix. Stripping [ and the
                    ' suffix leaves text for Val: [12_WIDTH] gives 12, and [12_MAXIMIZED] leaves
                    ' 12_, which Val also reads as 12. A name that does not start with a digit
                    ' gives 0.
                    If InStr(SR_str, "MAXIMIZED]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 1
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("MAXIMIZED]", "")))
                    ElseIf InStr(SR_str, "_WIDTH]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 2
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_WIDTH]", "")))
                    ElseIf InStr(SR_str, "_HEIGHT]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 3
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_HEIGHT]", "")))
                    ElseIf InStr(SR_str, "_LOCATION_X]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 4
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_LOCATION_X]", "")))
                    ElseIf InStr(SR_str, "_LOCATION_Y]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 5
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_LOCATION_Y]", "")))
                    ElseIf InStr(SR_str, "_UDPER]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 6
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_UDPER]", "")))
                    ElseIf InStr(SR_str, "_LRPER]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 7
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_LRPER]", "")))
                    ElseIf InStr(SR_str, "_PER3]", CompareMethod.Binary) <> 0 Then
                        iInitTag = 8
                        iValue = CInt(Val(SR_str.Replace("[", "").Replace("_PER3]", "")))
                    Else
                        iInitTag = -1
                        iValue = -1
                        ' Lines that are not form-size sections are kept for the rewritten file;
                        ' matched sections and their value lines are left out of it.
                        SW_str = SW_str & SR_str & vbCrLf
                    End If
                    If iValue <> -1 Then
                        ' Finds or creates the row for this form number, so that its settings, in
                        ' any order in the file, build up in one row.
                        dvForm = New DataView(dt, "FORM_NUM = " & iValue, "", DataViewRowState.CurrentRows)
                        If dvForm.Count = 0 Then
                            dr = dt.NewRow
                            dr("FORM_NUM") = iValue
                            dt.Rows.Add(dr)
                            dvForm = New DataView(dt, "FORM_NUM = " & iValue, "", DataViewRowState.CurrentRows)
                        End If
                    End If
                Else
                    If iInitTag > -1 Then
                        If dvForm.Count > 0 Then
                            ' Stores the value line in the column chosen by iInitTag, then resets
                            ' it to look for the next section; Val turns text that is not numeric
                            ' into 0.
                            dvForm(0)(iInitTag) = Val(SR_str)
                            iInitTag = -1
                            dvForm.Dispose()
                        End If
                    Else
                        SW_str = SW_str & SR_str & vbCrLf
                    End If
                End If
            End While
            SR.Close()
            ds.AcceptChanges()
            ' WriteSchema puts the table schema in the same XML file, next to the data.
            ds.WriteXml(FilePath.Replace(".ini", ".xml"), XmlWriteMode.WriteSchema)

            ' The settings file is overwritten with only the lines kept above, so the form-size
            ' entries then remain only in the XML and the timestamped copy.
            SW = New StreamWriter(FilePath, False, System.Text.Encoding.GetEncoding(932))
            SW.Write(SW_str)
            SW.Close()
        Catch ex As Exception
            ERMS(ex, "", True)
            Throw
        End Try
    End Sub

End Class
