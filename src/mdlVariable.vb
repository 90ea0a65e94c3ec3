''' <summary>
''' Holds the program's shared state as public module fields, so any code in the project reads and
''' writes one single copy without passing it around. There are no methods. The initializers run in
''' textual order the first time any member is touched, which is why the log paths can build on
''' GSTR_PATH declared just above them. Fields without an initializer start at their type's default:
''' 0, False, Nothing or the zero Date. The enums give named integer values, and otonaName groups
''' name and route strings held in the one shared acName.
''' </summary>
Module mdlVariable
    Public GINT_MODE As Integer
    Public GINT_MODE_SUB As Integer
    Public GINT_DBMODE As Integer
    Public GSTR_DBSERVER As String
    Public GSTR_DBNAME As String
    Public GSTR_DBUSER As String
    Public GSTR_PASS As String
    ''' <summary>
    ''' Integer's default 0 equals eyInitState.PRG_START, so the state starts there without an
    ''' explicit initializer.
    ''' </summary>
    Public GINT_STATE As Integer
    Public GINT_COL_CNT As Integer
    ''' <summary>
    ''' Declared without bounds, both arrays are Nothing until code assigns or ReDims them, and
    ''' indexing them before that throws NullReferenceException.
    ''' </summary>
    Public GSTR_PARAM() As String
    Public GINT_PARAM() As Integer
    Public GSTR_BANK_DIR As String

    Public gintCurrentRow As Integer
    ''' <summary>
    ''' Shared object references like this one are Nothing until assigned, and once set they keep
    ''' the object reachable until they are overwritten or cleared.
    ''' </summary>
    Public gfrmForm As Form
    Public gblPassOK As Boolean
    Public gblNewRow As Boolean
    Public gintHuda As Integer
    Public gintRyosyuInputMode As Integer
    Public gintPriBunkatuST As Integer
    Public gintPriBunkatuED As Integer
    Public gdtPriTarget As Date
    Public gdtPriKikanST As Date
    Public gdtPriKikanED As Date
    Public gdtPriUketuke As Date
    Public gdtPriUketukeST As Date
    Public gdtPriUketukeED As Date
    Public gdtPriKikanST_ZEN As Date
    Public gdtPriKikanED_ZEN As Date
    Public gdblService As Double
    Public gdblTokusyo As Double
    Public gintYoyaku As Integer = 0
    Public gintUserID As Integer
    Public gSortKbn As Integer = 0

    Public gintHidukeKBN As Integer
    Public gstrDT As String
    Public gstrAND As String
    Public gbooTRN As Boolean
    Public gblDgKakari As Boolean
    Public gintHikae As Integer
    Public gintBunkatuKBN As Integer
    Public gdtRyosyuItiran As Date
    Public gstrBuff1 As String
    Public gstrBuff2 As String
    Public gstrBuff3 As String
    Public gblnCheck As Boolean
    Public gblKondate As Boolean
    Public ginHeyaIndRowMax As Integer
    Public ginHeyaIndColMax As Integer
    Public gintLogonCode As Integer
    Public gblYoyaku As Boolean
    Public gblYoyaku2 As Boolean
    Public gintYoyakuCheckIn As Integer
    Public gstrCancelRiyu As String
    Public gblIncKariyoyaku As Boolean
    Public gstrDarekara As String
    Public gblHeyaName As Boolean
    Public gblRyosyuPrintPrev As Boolean
    Public gblAfterPrint As Boolean
    Public gintKanriNo_Aka As Integer
    Public gintKanriNo_Kuro As Integer
    Public gdtKeijoDT As Date
    Public gblKakunin As Boolean
    Public gfntFont As Font
    Public gblUtizeiPrint_02 As Boolean
    Public gdsDataSet As DataSet
    Public gdsDataSets As DataSet()
    Public gstrYoyakuFile As String
    Public gstrYoyakuFileEnd As String
    Public gstrString As String
    Public gblGridEditing As Boolean
    Public gintYoyakuCi As Integer
    ''' <summary>
    ''' Typed Integer, so a Boolean assigned to it under Option Strict Off becomes a number: True
    ''' stores -1 and False stores 0.
    ''' </summary>
    Public gbooHeyawariMode As Integer
    Public gstrAddMasta As String
    Public gblQuatalixKankoBus As Boolean
    Public GSTR_ICON As String
    Public GBOO_F5CHECKIN As Boolean
    Public GINT_KANTAN As Integer
    Public gintSyohinIndRowMax As Integer
    Public gintSyohinIndColMax As Integer
    Public GINT_YOYAKU_ITIRAN As Integer
    Public GDBL_POTIN_RITU As Double
    Public gbooTL As Boolean
    Public gbooYoyakuOnly As Boolean
    Public gbooPRT_ZEIBETU As Boolean
    Public gstrCTI_TEL_NUM As String
    Public gstrCTI_KOKYAKU_CODE As String
    Public gstrCTI_KOKYAKU_NAME As String 'チケットぴあ用 2009/5/14
    Public gbooColRow As Boolean '行列入れ替え 2009/10/22
    Public gbooCancelJogai As Boolean 'キャンセル料対象外集計表示 2009/10/22
    Public gbooDUMMY_PRINT As Boolean '伝票ダミー印字
    Public gbooRYOSYU_JIVE As Boolean '領収書二分割印字
    Public gdg As C1.Win.C1FlexGrid.C1FlexGrid ' set in childs, checked in mdiparentlist refresh
    Public gbooAUTO_NINZU As Boolean
    Public gint1Rmin As Integer
    Public gintOwnerForm As Integer
    Public gstrTLXMODE As String
    Public gblTWAY As Boolean
    Public gbooExitMsg As Boolean
    Public gbooBUNSEKI As Boolean
    Public gstrYOYAKU_LIST As String
    Public gstrYOYAKU_LIST2 As String
    Public gintRIYO_KBN As Integer
    Public gstrRIYO_KBN_NAME() As String
    Public gblTEIKYOBIKO As Boolean
    Public gcolorForm As System.Drawing.SystemColors
    ''' <summary>
    ''' Neither Hashtable is created here, so both are Nothing until assigned, unlike ghKENGEN,
    ''' which is built with New at initialization.
    ''' </summary>
    Public ghtPrinter As Hashtable
    Public ghtPaperBin As Hashtable

    ''' <summary>
    ''' Numbering starts at 1 and each following member adds one, so kakari is 2 and keiro, the
    ''' fourteenth member, is 14.
    ''' </summary>
    Public Enum optMode As Integer
        tiku = 1
        kakari
        mokuteki
        annai
        course
        gyosya
        kondate
        hasei
        eigyotanto
        syain
        syokai
        seikyu
        siten
        keiro
    End Enum
    ''' <summary>
    ''' With no explicit value the first member is 0, so bumon is 0, rmeiSEX_AD_CH_KBN is 3 and
    ''' kaijyo is 10. This differs from optMode, which starts at 1.
    ''' </summary>
    Public Enum etcMode As Integer
        bumon
        bus
        suitotyo
        rmeiSEX_AD_CH_KBN
        ckinSEX_AD_CH_KBN
        rmeiRYORI_RANK
        ckinRYORI_RANK
        keijo
        ryoAHY
        yoAHY
        kaijyo
    End Enum
    ''' <summary>
    ''' GINT_DBMODE values: 3 is PostgreSQL, 0 the OLE DB mode that builds both wildcard forms.
    ''' </summary>
    Public Enum eyDBMode As Integer
        INTEGRATED_MODE = 0
        POSTGRESQL = 3
    End Enum
    ''' <summary>
    ''' GINT_STATE before any connection is made.
    ''' </summary>
    Public Enum eyInitState As Integer
        PRG_START = 0
    End Enum

    ''' <summary>
    ''' As a Structure this is a value type, and Dim inside it declares public fields, so all nine
    ''' strings are reachable and each starts as Nothing.
    ''' </summary>
    Public Structure otonaName
        Dim hm As String  '氏   名   文字数（２０ 　　　　　　　　　　　　　　）
        Dim am As String  '氏　　名　文字数（２０ 　　　　　　　　　　　　　　）
        Dim aw As String  '旧　姓　　文字数（２０ 　　　　　　　　　　　　　　）
        Dim ca As String  '帰　　路　文字数（　８　　　　　　　　）
        Dim cb As String  '帰　　路　文字数（　８　　　　　　　　）
        Dim cc As String  '帰　　路　文字数（　８　　　　　　　　）
        Dim cd As String  '帰　　路　文字数（　８　　　　　　　　）
        Dim ce As String  '帰　　路　文字数（　８　　　　　　　　）
        Dim cf As String  '帰　　路　文字数（　８　　　　　　　　）
    End Structure

    ''' <summary>
    ''' Assigning acName to a local variable copies the whole structure, so changes made on the copy
    ''' do not reach this shared instance until it is assigned back.
    ''' </summary>
    Public acName As otonaName

    ''' <summary>
    ''' Resolved once during module initialization. If the code page cannot be found, GetEncoding
    ''' throws, and the first access to any member of this module fails with a
    ''' TypeInitializationException.
    ''' </summary>
    Public GSJIS_ENC As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' The trailing backslash lets the following paths be built by plain concatenation, for example
    ''' GSTR_PATH followed by ERROR_LOG.txt. Those paths are fixed at initialization, so changing
    ''' GSTR_PATH later does not update them.
    ''' </summary>
    Public GSTR_PATH As String = "C:\BRAVITRO_NET\"
    Public GSTR_INI As String = "BRAVITRO_NET.ini"
    Public GSTR_FILE_ERRLOG As String = GSTR_PATH & "ERROR_LOG.txt"
    Public GSTR_FILE_BKUPLOG As String = GSTR_PATH & "BKUP_LOG.txt"
    Public GSTR_FILE_RESTLOG As String = GSTR_PATH & "REST_LOG.txt"
    Public gstrKakinApp As String = GSTR_PATH & "Ichiraku.exe"
    Public GSTR_PATH_PALCARD As String = "C:\PALCARD\"

    Public gstReadOnly As String = " [読み取り専用]"
    ''' <summary>
    ''' Without an As clause a module field is typed Object, so this holds a boxed Color and needs a
    ''' conversion wherever a Color is required.
    ''' </summary>
    Public gcloFocusBack = System.Drawing.Color.LightCyan

    ''' <summary>
    ''' The bound 3 is the upper index, so the array has four elements, 0 through 3, all starting
    ''' False.
    ''' </summary>
    Public gbooRYOSYU23(3) As Boolean
    Public gblTWAYRANK As Boolean = False
    Public gblNWAYRANK As Boolean = False
    Public gintTAIZAI_CODE As Integer = 0
    Public gintTAIZAI_KAISYU_CODE As Integer = 0

    ''' <summary>
    ''' Nothing assigned to an Integer is 0, so this flag starts at 0 rather than at a null value.
    ''' </summary>
    Public gintAKAKURO_FLG As Integer = Nothing

    Public gblRiyo_kbn As Boolean = False

    Public gintTESURYO As Integer = 0
    Public gblBUSINESS As Boolean = False
    Public gblATENA As Boolean = True
    Public gbl2014Tokei As Boolean = False
    Public ghKENGEN As New Hashtable
    ''' <summary>
    ''' Five labels at indices 0 through 4, fixed at initialization.
    ''' </summary>
    Public gsKENGEN As String() = {"権限を使う", "マスタ保守", "部屋割", "送迎バス", "日次更新"}
    Public gblKOKYAKU_RENRAKU As Boolean = False
    Public gPrintBunkatuMode As Integer = 0
    Public gWaribikiMode As Boolean = False
    Public gPackMode As Integer = -999
    Public gPosDir As String = ""
    Public gblHeyaBetu As Boolean = False

    'Add 2010/12/01 集計
    Public gblRyosyuMatome As Boolean = False
    Public gblRyosyuOrSeikyu As Boolean = False
    Public gTukiMode As Integer = 0

    'SVF版を有効にすることの出来る流用
    Public gRLS As Boolean = False

    Public gblNyukin0203 As Boolean = False  '2012.12.16 入金

    Public gORDER As Integer = -1

    Public gstrHousi As String = "奉仕料"
    Public gstrService As String = "サービス料"

    Public gbl2053TravelTimer As Boolean = False
    Public gstrKido As String = ""

    Public gRT300 As Integer = 0

    Public gGENKIN As Integer = 0

    Public gblWebZaiko As Boolean = False

    ''' <summary>
    ''' Nothing until allocated, like the other unsized arrays gOptionMode, gEtcMode and gEg2Config
    ''' further down.
    ''' </summary>
    Public gCheckKbn() As Boolean
    Public gInputRyosyuDisp As Boolean

    Public gNandemoKbn As String

    '↓2015.02.09 追加 --------------------------------
    Public gServiceKbn As Boolean
    Public gCtiSubCnt As Integer
    Public gstrSetupDir As String
    Public gOptionMode() As Integer
    Public gEtcMode() As Integer
    Public gintKOKYAKU_SEQ As Integer
    '↑2015.02.09 追加 --------------------------------

    Public gintRyosyusyoNo As Integer
    Public gbooKGZ As Boolean
    Public gdtpKasikiri As DateTimePicker

    Public gEg2Config() As String

End Module
