' For every MATE register listed in REGMF, takes the tab-separated product file left in that
' register's FTP folder, backs it up, validates each line and inserts or updates the product
' master and last-purchase records, then merges the register's journal files into per-register
' journal files. Main drives all of it: settings and the shared database connection come first,
' then the register list, the journal folder and the tax and parameter lookups, which later steps
' read from module fields. A first pass renames each RestSyohin.txt to REN-RestSyohin.txt so that
' only that fixed file is read in the second pass. Line state moves through module fields:
' fc商品マスター更新 splits a line into mstr商品項目, fc項目チェック checks and normalises it into mtypRestSyohn,
' and fc商品テーブル更新 writes it for each target store.
Option Explicit On
Imports System.Math
Imports System.IO


Module modH0131MT


    ''' <summary>
    ''' One register key: company, store and register number, taken from the REGMF columns KAISYA,
    ''' TENPO and CD.
    ''' </summary>
    Private Structure udt受信
        Dim lngKAISYA As Long
        Dim lngTENPO As Long
        Dim lngREGNO As Long

        ''' <summary>
        ''' Sets all three keys in one call so that sbGet_REGMF can fill an array element straight
        ''' from a result row.
        ''' </summary>
        Sub setudt受信(k As Long, t As Long, r As Long)
            lngKAISYA = k
            lngTENPO = t
            lngREGNO = r
        End Sub
    End Structure

    ''' <summary>
    ''' One pair of SUB and VALUE1 from the name master, used to hold a copy of the department
    ''' conversion rows.
    ''' </summary>
    Private Structure Data
        Dim lngSUB As Long
        Dim decVALUE1 As Decimal
    End Structure

    ''' <summary>
    ''' Holds one line of the received file as strings, in file column order 0 to 20. fc項目チェック fills
    ''' and normalises it and the update routines read it, so it always describes the line currently
    ''' being processed.
    ''' </summary>
    Private Structure TYP_RestSyohn
        Dim var区分 As String                           '1:
        Dim var削除フラグ As String                     '2:
        Dim var商品コード As String                     '3:
        Dim varコード2 As String                        '4:
        Dim var部門コード As String                     '5:
        Dim varクラスコード As String                   '6:
        Dim varメーカーコード As String                 '7:
        Dim var仕入先コード As String                   '8:
        Dim var売税区分 As String                       '9:
        Dim var税抜原価 As String                       '10:
        Dim var税込原価 As String                       '11:
        Dim var税抜売価 As String                       '12:
        Dim var税込売価 As String                       '13:
        Dim var登録日 As String                         '14:
        Dim var商品名 As String                         '15:
        Dim varカナ名 As String                         '16:
        ''' <summary>
        ''' Fields 17 to 19 arrive as tax rates. fc項目チェック replaces them with the matching TAXMF
        ''' codes, so after the check they hold codes, not rates.
        ''' </summary>
        Dim var税コード原価の税率 As String             '17:
        Dim var税コード1の税率 As String                '18:
        Dim var税コード2の税率 As String                '19:
        Dim var売単価2税込 As String                    '20:
        Dim var売単価2税抜 As String                    '21:
    End Structure


    ''' <summary>
    ''' Copies of the XML settings, filled in Main after startup. gintIni会社 selects the company for
    ''' every master lookup and SQL filter, gstrIniLOG_PATH is the folder Write_Log writes to, and
    ''' gintIni端末 is stamped on every written product and last-purchase row.
    ''' </summary>
    Public gstrAPL_PATH As String          'プログラム開始ディレクトリー
    Public gstrDirJanal As String = ""          'ジャーナル保存ディレクトリー
    Public gintSTART_Date As Integer       'プログラム開始日付
    Public gintSTART_Time As Integer       'プログラム開始時刻
    Public gintIni会社 As Integer          'Ini会社
    Public gintIni店舗 As Integer          'Ini店舗
    Public gstrIni名称 As String           'Ini名称
    Public gintIni端末 As Integer          'Ini端末
    Public gstrIni端末名称 As String       'Ini端末名称
    Public glngIni担当者 As Long           'Ini担当者
    Public gintInt複数起動 As Integer      'Ini複数起動
    Public gstrIniオラクル As String
    Public gstrIniCSV_READ_PATH As String
    Public gstrIniCSV_READ_PATHLast As String
    Public gintIniCSV_READ_Last As Integer
    Public gstrIniCSV_WRITE_PATH As String
    Public gstrIniCSV_WRITE_PATHLast As String
    Public gintIniCSV_WRITE_Last As Integer
    Public gstrIniEXCEL_PATH As String
    Public gstrIniPDF_PATH As String
    Public gstrIniLOG_PATH As String
    Public gstrIniLOG As String
    Public gintIni端末Level As Integer          'Ini端末Level
    Public gintIni担当Level As Integer          'Ini担当Level
    Public gintIniメンテMode As Integer          'Iniメンテ可否
    Public gblnIni実行chk As Boolean          'Ini実行時のメッセージ表示
    Public gintIniSuperPassWord As Integer          'Iniスーパーパスワード
    Public gintIniPrintNo As Integer          'Iniプリンタ
    Public gintIni検索 As Integer          '検索 : 0=ナシ,1=あり
    Public gintIni処理店舗 As Integer          '処理店舗(他店）
    Public gintIni週開始曜日 As Integer          '週開始日
    Public gintIni合計検証 As Integer          '合計検証:0=しない,1=する
    Public gintIni複数実行 As Integer          '複数実行:0=しない,1=する
    Public gintIni履歴実行 As Integer          '履歴実行:0=しない,1=する
    Public gintIniMATE As Integer          'MATE実行モード:0=MATE32,1=MATE64 
    Public gintIni発仕分配 As Integer          '発注数量を仕入先別に分配する:0=ナシ,1=あり
    Public gintIni伝票変更Pass As Integer           '伝票変更Pass:0=ナシ,1=あり
    Public gintIni伝票削除Pass As Integer           '伝票削除Pass:0=ナシ,1=あり
    Public gintIni下代表示  As Integer          '下代表示:0=ナシ,1=あり

    ''' <summary>
    ''' Per-register counters, reset for each register. mlngRecCnt counts store rows written to the
    ''' product master, and mlngErrCnt counts rejected lines plus one for a read that stopped on an
    ''' exception.
    ''' </summary>
    Dim mlngErrCnt As Long, mlngRecCnt As Long
    ''' <summary>
    ''' mbln部門変換 is True when department conversion rows were found. The next two fields cache the
    ''' last source department and its converted code, so consecutive lines with the same department
    ''' skip the table scan.
    ''' </summary>
    Dim mbln部門変換 As Boolean = False
    Dim mint直前部門 As Integer = 0     '変換前 
    Dim mint直前部門変換後 As Integer = 0  '変換後 

    ''' <summary>
    ''' Shared database helper. fncInitDB hands its connection and the helper itself to each master
    ''' object below, so they all work on one connection, which Main closes at the end.
    ''' </summary>
    Dim gobjCommDB As clsCommDB.mclsCommDB = New clsCommDB.mclsCommDB()
    Dim gobjRegMF As clsREGMF.mclsREGMF = New clsREGMF.mclsREGMF
    Dim gobj共通TAX As cls共通.mclsTAX = New cls共通.mclsTAX
    Dim gobj共通JAN As cls共通.mClsＪＡＮ管理 = New cls共通.mClsＪＡＮ管理
    Dim gobj共通4Out5in As cls共通.mcls4Out5in = New cls共通.mcls4Out5in
    Dim gobjSName As clsSNAME.mclsSNAME = New clsSNAME.mclsSNAME
    Dim gobjSYOHN As clsSYOHN.mclsSYOHN = New clsSYOHN.mclsSYOHN
    Dim gobjTaxmf As clsTAXMF.mclsTAXMF = New clsTAXMF.mclsTAXMF
    Dim gobjLASTSIIRE As ClsLASTSIIRE.mclsLastSiire = New ClsLASTSIIRE.mclsLastSiire
    Public gobjSystem As clsSYSTM.mclsSYSTM = New clsSYSTM.mclsSYSTM
    Public gobjTENPO As clsTENPO.mclsTENPO = New clsTENPO.mclsTENPO
    Public gobjBumon As clsBUMON.mclsBUMON = New clsBUMON.mclsBUMON


    Public gstrIniプリンター As String = "" '初期設定XMLファイルからセット
    ''' <summary>
    ''' Reads and writes the two XML settings files. Its H0103MT settings give the FTP root and the
    ''' company filter, and its H0131MT settings hold the date of the last backup cleanup.
    ''' </summary>
    Public gobjH0131MT As clsH0131MT = New clsH0131MT      '初期設定XMLファイルアクセスクラス

    ''' <summary>
    ''' Target store list for the current product line. Its columns are added once in sb税計算情報取得, and
    ''' its rows are rebuilt for every line in fc商品テーブル更新.
    ''' </summary>
    Public gdtbTenpo As DataTable = New DataTable

    ''' <summary>
    ''' Paths for the register being processed. Main sets them for each register, and the file
    ''' routines read them instead of taking parameters.
    ''' </summary>
    Dim mstrフルパス受信ファイル名 As String
    Dim mstr保存フォルダ名 As String
    Dim mstrフルパス保存ファイル名 As String
    Dim mstrフルパス保存エラーファイル名 As String
    Dim mstr会社 As String
    Dim mstr店舗 As String
    Dim mstr商品項目() As String
    Dim mstrError As String
    ''' <summary>
    ''' Program start time in HH:mm:ss, appended to each line written to the error file.
    ''' </summary>
    Dim mstrTime As String
    ''' <summary>
    ''' Tax settings from TAXMF code 1. mlngZDATE is the yyyyMMdd date from which RITU2 replaces
    ''' RITU1. It stays 0 when no row exists, so every later date test then selects RITU2.
    ''' </summary>
    Dim mintHASU As Integer
    Dim mlngRITU As Long
    Dim mlngZDATE As Long
    ''' <summary>
    ''' Company parameters from the name master, main code 999. Sub 32 picks the product history
    ''' mode, sub 33 the rounding mode for tax-exclusive amounts, sub 40 the single store-0 mode and
    ''' sub 27 the all-stores mode. Each one is 0 when its row is absent.
    ''' </summary>
    Dim mint商品変更履歴取得パラメータ As Integer
    Dim mint原価率計算パラメータ As Integer
    Dim mint商品店別対応パラメータ As Integer
    Dim mstr結果ファイル名 As String
    Dim mint商品緊急登録パラメータ As Integer       '経営資源対応

    ''' <summary>
    ''' Sorted record keys of the journal file that AppendJanal is appending to. MakeIndex rebuilds
    ''' them whenever AppendJanal switches to another target file.
    ''' </summary>
    Dim mlngKey() As Long
    ''' <summary>
    ''' Assumed byte length of one stored journal line, line break included. It is used only to size
    ''' mlngKey.
    ''' </summary>
    Const C_RecSize_JANAL As Long = 79


    ''' <summary>
    ''' Registers to process, indexed from 1. Element 0 is never filled, so an array holding one
    ''' register has UBound 1.
    ''' </summary>
    Dim g受信ファイル() As udt受信

    Dim mtypRestSyohn As TYP_RestSyohn
    Dim udtSNAME_BHEN() As Data


    ''' <summary>
    ''' Runs the whole batch and ends the process with End. The order of the setup calls matters,
    ''' because later steps read module fields filled by earlier ones.
    ''' </summary>
    Sub Main()
        Dim blnSAVE As Boolean
        Dim lngREGCnt As Long
        Dim str新ファイル名 As String
        Dim str入力フォルダー As String
        Dim strMsg As String = ""

        '初期設定ファイル読込み
        gobjH0131MT.FncH0131MTXML初期設定_READ()
        ' Both XML files are read before startup, so the FTP root, the company filter and the last
        ' cleanup date are available later in Main.
        gobjH0131MT.FncH0103MTXML初期設定_READ()

        gstrAPL_PATH = Application.StartupPath()
        'Startup処理
        gobjCommDB.mstrPATH = gstrAPL_PATH

        ' pfc共通開始 must succeed before the database is opened. If it fails, a message is shown and
        ' the program ends.
        If gobjCommDB.pfc共通開始(True) = False Then
            strMsg = "プログラム開始できませんでした。強制終了いたします。"

            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End
        End If
        'DBオープン
        strMsg = fncInitDB()
        ' fncInitDB returns an empty string on success, so any other text is shown and the run
        ' stops.
        If strMsg <> "" Then
            MessageBox.Show(strMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            End
        End If


        gintIni会社 = gobjCommDB.Xml初期設定.Xml会社
        gintIni店舗 = gobjCommDB.Xml初期設定.Xml店舗
        gstrIni名称 = gobjCommDB.Xml初期設定.Xml名称
        gintIni端末 = gobjCommDB.Xml初期設定.Xml端末
        gstrIni端末名称 = gobjCommDB.Xml初期設定.Xml端末名称
        glngIni担当者 = gobjCommDB.Xml初期設定.Xml担当者
        gintInt複数起動 = gobjCommDB.Xml初期設定.Xml複数起動
        gstrIniオラクル = gobjCommDB.Xml初期設定.Xmlオラクル
        gstrIniCSV_READ_PATH = gobjCommDB.Xml初期設定.XmlCSV_READ_PATH
        gstrIniCSV_READ_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_READ_PATHLast
        gintIniCSV_READ_Last = gobjCommDB.Xml初期設定.XmlCSV_READ_Last
        gstrIniCSV_WRITE_PATH = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATH
        gstrIniCSV_WRITE_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast
        gintIniCSV_WRITE_Last = gobjCommDB.Xml初期設定.XmlCSV_WRITE_Last
        gstrIniEXCEL_PATH = gobjCommDB.Xml初期設定.XmlEXCEL_PATH
        gstrIniPDF_PATH = gobjCommDB.Xml初期設定.XmlPDF_PATH
        gstrIniLOG_PATH = gobjCommDB.Xml初期設定.XmlLOG_PATH
        gstrIniLOG = gobjCommDB.Xml初期設定.XmlLOG
        gintIni端末Level = gobjCommDB.Xml初期設定.Xml端末Level
        gintIni担当Level = gobjCommDB.Xml初期設定.Xml担当Level
        gintIniメンテMode = gobjCommDB.Xml初期設定.XmlメンテMode
        gblnIni実行chk = gobjCommDB.Xml初期設定.Xml実行チェック
        gintIniSuperPassWord = gobjCommDB.Xml初期設定.XmlSuperPassWord
        gintIniPrintNo = gobjCommDB.Xml初期設定.XmlPrintNo
        gintIni検索 = gobjCommDB.Xml初期設定.Xml検索
        gintIni処理店舗 = gobjCommDB.Xml初期設定.Xml処理店舗           '他店舗扱い
        gintIni週開始曜日 = gobjCommDB.Xml初期設定.Xml週開始曜日
        gstrIniプリンター = gobjCommDB.Xml初期設定.Xmlプリンター     ' 初期設定XMLファイルからセット
        gintIni合計検証 = gobjCommDB.Xml初期設定.Xml合計検証
        gintIni複数実行 = gobjCommDB.Xml初期設定.Xml複数実行
        gintIni履歴実行 = gobjCommDB.Xml初期設定.Xml履歴実行
        gintIniMATE = gobjCommDB.Xml初期設定.XmlMATE
        gintIni発仕分配 = gobjCommDB.Xml初期設定.Xml発仕分配
        gintIni伝票変更Pass = gobjCommDB.Xml初期設定.Xml伝票変更Pass
        gintIni伝票削除Pass = gobjCommDB.Xml初期設定.Xml伝票削除Pass
        gintIni下代表示 = gobjCommDB.Xml初期設定.Xml下代表示
        ' Captured once, so every error line written in this run carries the same time.
        mstrTime = Format(Now, "HH:mm:ss")

        ' sbGet_REGMF leaves the array Nothing when no register matches. In that case the run ends
        ' here, after the connection is closed.
        Call sbGet_REGMF()
        If g受信ファイル Is Nothing OrElse UBound(g受信ファイル) = 0 Then
            gobjCommDB.psb共通終了()
            gobjCommDB.mcnnMate.Close()
            gobjCommDB = Nothing
            End
        End If
        ' The journal folder must exist before any journal is merged. If it cannot be read or
        ' created, the run stops before any file is touched.
        If fcジャーナルフォルダー取得() = False Then
            End
        End If
        ' Loads the tax rates, the company parameters and the department table, and adds the
        ' gdtbTenpo columns. It must run before any product line is processed.
        Call sb税計算情報取得()

        '重複防止
        For lngREGCnt = 1 To UBound(g受信ファイル)
            ' First pass: each waiting RestSyohin.txt is renamed to REN-RestSyohin.txt. If a REN
            ' file is still there from an earlier run, the new file is left waiting, so the older
            ' one is processed first.
            mlngErrCnt = 0
            mlngRecCnt = 0

            str入力フォルダー = gobjH0131MT.H0103MTXml初期設定.XmlFtpRoot

            str入力フォルダー = str入力フォルダー & "\KAISYA" & g受信ファイル(lngREGCnt).lngKAISYA
            str入力フォルダー = str入力フォルダー & "\TEN" & Format(g受信ファイル(lngREGCnt).lngTENPO, "00000")
            str入力フォルダー = str入力フォルダー & "\REG" & Format(g受信ファイル(lngREGCnt).lngREGNO, "000")

            mstrフルパス受信ファイル名 = str入力フォルダー & "\RestSyohin.txt"
            str新ファイル名 = str入力フォルダー & "\REN-RestSyohin.txt"

            If Dir(mstrフルパス受信ファイル名, FileAttribute.Normal) <> "" Then     '受信ファイル有り
                If Dir(str新ファイル名, FileAttribute.Normal) = "" Then
                    ' RenameFile takes the new name without a folder, so only the file name is
                    ' passed.
                    str新ファイル名 = "REN-RestSyohin.txt"
                    Call sbリネイム(mstrフルパス受信ファイル名, str新ファイル名)
                End If
            End If
        Next

        ' Second pass: only REN-RestSyohin.txt files are read, so a file that arrives during
        ' processing waits for the next run.
        For lngREGCnt = 1 To UBound(g受信ファイル)
            mlngErrCnt = 0
            mlngRecCnt = 0

            str入力フォルダー = gobjH0131MT.H0103MTXml初期設定.XmlFtpRoot
            str入力フォルダー = str入力フォルダー & "\KAISYA" & g受信ファイル(lngREGCnt).lngKAISYA
            str入力フォルダー = str入力フォルダー & "\TEN" & Format(g受信ファイル(lngREGCnt).lngTENPO, "00000")
            str入力フォルダー = str入力フォルダー & "\REG" & Format(g受信ファイル(lngREGCnt).lngREGNO, "000")

            mstrフルパス受信ファイル名 = str入力フォルダー & "\REN-RestSyohin.txt"

            mstr保存フォルダ名 = str入力フォルダー & "\BackUP"


            ' Backup names are a six-character yyMMdd prefix plus REN-RestSyohin.txt, 24
            ' characters in all, which is the length sb保存ファイル削除 looks for. The E_ error files are
            ' 26 characters long and are not removed by it.
            mstrフルパス保存ファイル名 = mstr保存フォルダ名 & "\" & Format(Now, "yyMMdd") & "REN-RestSyohin.txt"

            mstrフルパス保存エラーファイル名 = mstr保存フォルダ名 & "\"
            mstrフルパス保存エラーファイル名 = mstrフルパス保存エラーファイル名 & "E_" & Format(Now, "yyMMdd") & "REN-RestSyohin.txt"

            '日付の確認(削除する日は全レジの保存フォルダー)
            If blnSAVE OrElse gobjH0131MT.H0131MTXml初期設定.XmlLastDelDate <> Format(Now, "yyyyMMdd") Then
                ' Cleanup runs when the stored last cleanup date differs from today. blnSAVE then
                ' stays True, so the BackUP folder of every later register in this run is cleaned
                ' too. The date is saved, so a second run on the same day skips the cleanup.
                blnSAVE = True
                'データ削除
                Call sb保存ファイル削除(mstr保存フォルダ名)

                gobjH0131MT.H0131MTXml初期設定.XmlLastDelDate = Format(Now, "yyyyMMdd")
                gobjH0131MT.subH0131MTXML初期設定_WRITE()
            End If

            If Dir(mstrフルパス受信ファイル名, FileAttribute.Normal) <> "" Then     '受信ファイル有り
                ' The received file is deleted only after its backup copy is written and the
                ' update routine returns True. The update routine returns True even when some
                ' lines were rejected, because those lines are kept in the error file.
                If fcデータ保存() Then
                    ' The Long keys are stored as strings and later used as the company and store
                    ' of the product and last-purchase writes.
                    mstr会社 = g受信ファイル(lngREGCnt).lngKAISYA
                    mstr店舗 = g受信ファイル(lngREGCnt).lngTENPO

                    If fc商品マスター更新() Then
                        Call sb受信ファイル削除()
                    End If
                End If

                ' Both counters hold the values left by fc商品マスター更新 for this register.
                If mlngErrCnt = 0 Then
                    Write_Log("Main", "◎Update Syohn Success　入力レコード件数：" & mlngRecCnt)
                Else
                    Write_Log("Main", "▲Update Syohn Failure　入力レコード件数：" & mlngRecCnt)
                    Write_Log("Main", "▲Update Syohn Failure　不正レコード件数：" & mlngErrCnt)
                End If
            End If

            ' Journal merging runs for every register, whether or not a product file was present.
            Call Syori_PosJournal(str入力フォルダー, g受信ファイル(lngREGCnt).lngKAISYA, Format(g受信ファイル(lngREGCnt).lngTENPO, "00000"), Format(g受信ファイル(lngREGCnt).lngREGNO, "000"))

        Next
        ' An IO failure while ending is only logged, so the connection is still closed afterwards.
        Try
            gobjCommDB.psb共通終了()
        Catch ex As IOException
            Write_Log("Main", "▲FileIO　psb共通終了 " & ex.Message)
        End Try
        gobjCommDB.mcnnMate.Close()
        gobjCommDB = Nothing
        '終了処理
        End
    End Sub
    '------------------------------------------------------------------------------
    ' 機能      : データベース初期化処理
    ' 返り値    : エラーメッセージ(接続できた場合は空文字)
    ' アルゴリズム:
    '------------------------------------------------------------------------------
    Function fncInitDB() As String
        'データベースに接続
        If gobjCommDB.pfcDBOpen() = False Then
            ' On failure the text is returned for Main to show, and none of the master objects
            ' gets a connection.
            Return ("データベースに接続できませんでした。強制終了いたします。")
        End If

        gobjCommDB.mblnMsgBox禁止 = True
        ''インスタンス作成・各ＤＢの接続
        gobjRegMF.mcnnMate = gobjCommDB.mcnnMate
        gobjSYOHN.mcnnMate = gobjCommDB.mcnnMate
        gobjTaxmf.mcnnMate = gobjCommDB.mcnnMate
        gobjSName.mcnnMate = gobjCommDB.mcnnMate
        gobjLASTSIIRE.mcnnMate = gobjCommDB.mcnnMate
        gobjSystem.mcnnMate = gobjCommDB.mcnnMate
        gobjTENPO.mcnnMate = gobjCommDB.mcnnMate
        gobjBumon.mcnnMate = gobjCommDB.mcnnMate

        gobjRegMF.mobjcommDB = gobjCommDB
        gobjSYOHN.mobjcommDB = gobjCommDB
        gobjTaxmf.mobjcommDB = gobjCommDB
        gobjSName.mobjcommDB = gobjCommDB
        gobjLASTSIIRE.mobjcommDB = gobjCommDB
        gobjSystem.mobjcommDB = gobjCommDB
        gobjTENPO.mobjcommDB = gobjCommDB
        gobjBumon.mobjcommDB = gobjCommDB

        ' The start date and time are the values gobjCommDB holds after pfcGetSysdate.
        gobjCommDB.pfcGetSysdate()
        gintSTART_Date = gobjCommDB.mintSYSDATE                           ' プログラム開始日付
        gintSTART_Time = gobjCommDB.mintSYSDATE_Time                      ' プログラム開始時刻

        Return ""

    End Function

    ''' <summary>
    ''' Renames a file in place with retries. It waits 2 seconds before the first try and 3 seconds
    ''' after each failure, logging every failure. After the fifth failure it returns without
    ''' renaming, so Main's second pass finds no REN file for that register and the original stays
    ''' for the next run.
    ''' </summary>
    Private Sub sbリネイム(ByVal strフルパスファイル名 As String, _
                      ByVal str新ファイル名 As String)

        Dim iCnt As Integer

        iCnt = 0
        On Error GoTo 2
        System.Threading.Thread.Sleep(2000)
1:
        My.Computer.FileSystem.RenameFile(strフルパスファイル名, str新ファイル名)
        Exit Sub
2:
        System.Threading.Thread.Sleep(3000)

        iCnt = iCnt + 1
        Psbログ出力("ＲｅＮａｍｅ失敗 " & iCnt)

        ' iCnt counts failures, so the rename is tried at most five times: the first try and four
        ' retries.
        If iCnt < 5 Then
            Resume 1
        End If

    End Sub
    '------------------------------------------------------------------------------
    ' 機能      : POS端末マスターの取得
    ' 返り値    : なし
    ' 機能説明  : 
    ' 備考      : 
    '------------------------------------------------------------------------------
    Private Sub sbGet_REGMF()
        Dim strSQL As String
        Dim rowDB As DataRow
        Dim lngRecCnt As Long
        strSQL = ""
        '
        lngRecCnt = 0
        ' NVL keeps nulls out of the row values, so the Long parameters of setudt受信 always receive
        ' numbers.
        strSQL = strSQL & " select "
        strSQL = strSQL & "  NVL(KAISYA       ,0 ) AS KAISYA"
        strSQL = strSQL & " ,NVL(TENPO        ,0 ) AS TENPO"
        strSQL = strSQL & " ,NVL(CD           ,0 ) AS CD"
        strSQL = strSQL & " ,NVL(NM         ,' ' ) AS NM"
        strSQL = strSQL & " ,NVL(OPEN_SW    ,0   ) AS OPEN_SW"
        strSQL = strSQL & " ,NVL(PC_IP      ,' ' ) AS PC_IP"
        strSQL = strSQL & " ,NVL(TANMATU    ,' ' ) AS TANMATU"
        strSQL = strSQL & " ,NVL(RECVDATE   ,0   ) AS RECVDATE"
        strSQL = strSQL & " ,NVL(RECVTIME   ,0   ) AS RECVTIME"
        strSQL = strSQL & " ,NVL(RECV       ,0   ) AS RECV"
        strSQL = strSQL & " ,NVL(RECV_CNT   ,0   ) AS RECV_CNT"
        strSQL = strSQL & " ,NVL(EODDATE    ,0   ) AS EODDATE"
        strSQL = strSQL & " ,NVL(EODTIME    ,0   ) AS EODTIME"
        strSQL = strSQL & " ,NVL(EOD        ,0   ) AS EOD"
        strSQL = strSQL & " ,NVL(EOD_CNT    ,0   ) AS EOD_CNT"
        strSQL = strSQL & " ,NVL(SEND_SW    ,0   ) AS SEND_SW"
        strSQL = strSQL & " ,NVL(SENDDATE   ,0   ) AS SENDDATE"
        strSQL = strSQL & " ,NVL(SENDTIME   ,0   ) AS SENDTIME"
        strSQL = strSQL & " ,NVL(SEND       ,0   ) AS SEND"
        strSQL = strSQL & " ,NVL(SEND_CNT   ,0   ) AS SEND_CNT"
        strSQL = strSQL & " from REGMF "

        ' Only registers whose TANMATU is MATE and whose OPEN_SW is 0 are read. An XmlKaisya of
        ' "0" takes every company, and any other value limits the list to the configured company.
        strSQL = strSQL & "    where  NVL(TANMATU ,' ') = 'MATE' "
        strSQL = strSQL & "      AND  NVL(OPEN_SW ,0) = 0 "
        If gobjH0131MT.H0103MTXml初期設定.XmlKaisya <> "0" Then
            strSQL = strSQL & "   AND KAISYA = " & gintIni会社
        End If

        ' Ordering by company, store and register fixes the order in which the folders are
        ' processed.
        strSQL = strSQL & " order by KAISYA, TENPO, CD "

        If gobjRegMF.fncSQL_DataTable_EXEC(strSQL) = True Then
            For Each rowDB In gobjRegMF.mDBTable.Rows
                lngRecCnt = lngRecCnt + 1
                ' ReDim Preserve grows the array by one for each row, so the first register lands
                ' at index 1.
                ReDim Preserve g受信ファイル(lngRecCnt)
                g受信ファイル(lngRecCnt).setudt受信(rowDB("KAISYA"), rowDB("TENPO"), rowDB("CD"))
            Next
        End If


    End Sub        '


    ''' <summary>
    ''' Reads the system master for the configured company, puts its journal folder into
    ''' gstrDirJanal and creates that folder when it is missing. If either step fails, it logs the
    ''' failure and returns False.
    ''' </summary>
    Private Function fcジャーナルフォルダー取得() As Boolean
        Dim blnReturn As Boolean = False
        Dim clsS As clsSYSTM.mclsSYSTM

        clsS = gobjSystem

        Call clsS.subシステム_Clear_All()

        clsS.mudtSYSTM(0).mintKAISYA = gintIni会社    '会社設定時フリーズする対応

        If clsS.fncシステム_get() = True Then   'システムマスター取得成功
            gstrDirJanal = clsS.mudtSYSTM(0).mstrJANALDIR

            If CheckMakeDir(gstrDirJanal) = False Then
                Psbログ出力("ジャーナル保存ディレクトリーが不正です。強制終了します。")
                Exit Function
            End If
        Else

            Psbログ出力("システムマスター情報の取得に失敗しました。強制終了します。")
            Exit Function
        End If
        clsS = Nothing
        blnReturn = True

        Return blnReturn

    End Function

    ''' <summary>
    ''' Loads all the lookup data that line processing needs: the current tax rate and rounding from
    ''' TAXMF code 1, four company parameters, the department conversion rows and the gdtbTenpo
    ''' schema.
    ''' </summary>
    Private Sub sb税計算情報取得()
        Dim clsT As clsTAXMF.mclsTAXMF

        Dim iCnt As Integer
        Dim dtlTemp As DataColumn()
        Dim lngRITU1 As Long
        Dim lngRITU2 As Long
        Dim lngZDATE As Long

        '--------------------------------------------------------------------------------
        'START: 税抜き計算

        clsT = gobjTaxmf

        Call clsT.sub税_Clear_All()
        clsT.mudtTAXMF(0).mintKAISYA = gintIni会社
        clsT.mudtTAXMF(0).mintCD = 1


        If clsT.fnc税_get Then  'データあり

            mintHASU = clsT.mudtTAXMF(0).mintHASU       '端数
            lngRITU1 = clsT.mudtTAXMF(0).mdecRITU1
            lngRITU2 = clsT.mudtTAXMF(0).mdecRITU2
            lngZDATE = clsT.mudtTAXMF(0).mintZDATE

            ' Today's yyyyMMdd string is compared with the Long change date as a number, so from
            ' the change date on, RITU2 becomes the current rate.
            mlngZDATE = lngZDATE
            '税率変更日より後の場合
            If Format(Now, "yyyyMMdd") >= lngZDATE Then
                mlngRITU = lngRITU2
            Else
                mlngRITU = lngRITU1
            End If

        Else    'データなし

            ' Without a tax row, mintHASU is 0 and mlngRITU and mlngZDATE keep the values they
            ' already had.
            mintHASU = 0    '端数
            lngRITU1 = 5
            lngRITU2 = 5
        End If
        clsT = Nothing
        '------------------------
        Call gobjSName.subその他名_Clear_All()
        gobjSName.mudtSNAME(0).mintKAISYA = gintIni会社
        gobjSName.mudtSNAME(0).mintMAIN = 999
        gobjSName.mudtSNAME(0).mlngSUB = 32
        If gobjSName.fncその他名_get() Then
            ' Convert.ToInt32 rounds VALUE1 to the nearest integer, with halves going to the even
            ' number, so 2.5 gives 2.
            mint商品変更履歴取得パラメータ = Convert.ToInt32(gobjSName.mudtSNAME(0).mdecVALUE1)
        Else
            mint商品変更履歴取得パラメータ = 0
        End If

        gobjSName.mudtSNAME(0).mintKAISYA = gintIni会社
        gobjSName.mudtSNAME(0).mintMAIN = 999
        gobjSName.mudtSNAME(0).mlngSUB = 33
        If gobjSName.fncその他名_get() Then
            mint原価率計算パラメータ = Convert.ToInt32(gobjSName.mudtSNAME(0).mdecVALUE1)
        Else
            mint原価率計算パラメータ = 0
        End If

        gobjSName.mudtSNAME(0).mintKAISYA = gintIni会社
        gobjSName.mudtSNAME(0).mintMAIN = 999
        gobjSName.mudtSNAME(0).mlngSUB = 40
        If gobjSName.fncその他名_get() Then
            mint商品店別対応パラメータ = Convert.ToInt32(gobjSName.mudtSNAME(0).mdecVALUE1)
        Else
            mint商品店別対応パラメータ = 0
        End If

        gobjSName.mudtSNAME(0).mintKAISYA = gintIni会社
        gobjSName.mudtSNAME(0).mintMAIN = 999
        gobjSName.mudtSNAME(0).mlngSUB = 27
        If gobjSName.fncその他名_get() Then
            mint商品緊急登録パラメータ = Convert.ToInt32(gobjSName.mudtSNAME(0).mdecVALUE1)
        Else
            mint商品緊急登録パラメータ = 0
        End If

        ' Loads every main-75 row with sub codes 1 to 999999. Each row maps a source department
        ' held in VALUE1 to the department stored in the product master, held in SUB.
        With gobjSName
            .mintKaisya = gintIni会社
            .mintFromMain = 75
            .mintToMain = 75
            .mlngFromSub = 1
            .mlngToSub = 999999


            ' gobjSName is not reloaded after this, so its mudtSNAME array keeps these rows for
            ' the department lookups in fc商品テーブル更新.
            If gobjSName.fncその他名複数_get() Then
                mbln部門変換 = True

                ReDim udtSNAME_BHEN(0 To UBound(gobjSName.mudtSNAME))
                For iCnt = 0 To UBound(gobjSName.mudtSNAME)
                    udtSNAME_BHEN(iCnt).lngSUB = gobjSName.mudtSNAME(iCnt).mlngSUB
                    udtSNAME_BHEN(iCnt).decVALUE1 = gobjSName.mudtSNAME(iCnt).mdecVALUE1
                Next
            Else
                mbln部門変換 = False
            End If
        End With

        'スキーマー作成
        ReDim dtlTemp(1)
        ' CD is an Integer primary key, so each store can appear at most once. Because the columns
        ' are added here, this routine must run only once; adding a column name a second time
        ' fails.
        dtlTemp(0) = gdtbTenpo.Columns.Add("CD", GetType(Integer))
        gdtbTenpo.PrimaryKey = dtlTemp
        gdtbTenpo.Columns.Add("NM", GetType(String))
        gdtbTenpo.Columns.Add("CDNM", GetType(String))


    End Sub        '


    ''' <summary>
    ''' Returns True when the folder exists or has been created. Any failure, such as an invalid
    ''' path, is logged and gives False instead of an exception.
    ''' </summary>
    Public Function CheckMakeDir(ByRef strDir As String) As Boolean

        CheckMakeDir = False
        Try
            If Directory.Exists(strDir) = False Then
                Directory.CreateDirectory(strDir)
            End If
            CheckMakeDir = True
        Catch ex As Exception
            Write_Log("MakeDir", "■ Failure  Dir = " & strDir)
        End Try
    End Function

    ''' <summary>
    ''' Deletes backup copies in the given folder whose file time is more than 365 days before now.
    ''' Names are compared in upper case and must be 24 characters ending in REN-RESTSYOHIN.TXT.
    ''' That matches the yyMMdd backups made by Main and leaves out the 26-character E_ error files.
    ''' </summary>
    Private Sub sb保存ファイル削除(ByVal str保存フォルダ名 As String)
        Dim strRet As String


        strRet = Dir(str保存フォルダ名 & "\" & "*.*", FileAttribute.Normal)

        Do Until strRet = ""

            Dim strFileName As String
            Dim datFTime As Object

            strFileName = StrConv(strRet, vbUpperCase)

            If Len(strFileName) = 24 Then

                If Right(strFileName, 18) = "REN-RESTSYOHIN.TXT" Then
                    datFTime = FileDateTime(str保存フォルダ名 & "\" & strRet)
                    If datFTime < DateAdd("d", -365, Now) Then
                        Kill(str保存フォルダ名 & "\" & strRet)
                    End If
                End If
            End If
            ' Dir() with no argument continues the listing started above, so no other Dir call may
            ' run inside this loop.
            strRet = Dir()
        Loop
    End Sub


    ''' <summary>
    ''' Removes tax from a tax-included amount. The tax is amount × rate ÷ (100 + rate), rounded to
    ''' intSKETA decimals with the mode from parameter 33, and the result is the amount minus that
    ''' tax. For 1000 at rate 10 the tax is 90.909…: truncation (mode 0) gives 90 and a result of
    ''' 910, while rounding or ceiling (modes 1 and 2) give 91 and 909.
    ''' </summary>
    Private Function fc税抜価格計算(ByVal dblKIN As Double, ByVal intSKETA As Integer, intTaxCode As Integer) As Double
        Dim dbl消費税 As Double
        Dim dbl税抜金額 As Double

        ' The rate comes from the tax code, RITU1 or RITU2 depending on today's date. A rate of 0,
        ' or an unknown rounding mode, gives a tax of 0, so the amount comes back unchanged.
        Dim lngTaxRate As Long = FncGetTaxRate(intTaxCode)

        dbl消費税 = dblKIN * lngTaxRate
        dbl消費税 = dbl消費税 / (100 + lngTaxRate)

        '消費税の端数処理
        dbl消費税 = Pfc端数処理(mint原価率計算パラメータ, dbl消費税, intSKETA)
        dbl税抜金額 = dblKIN - dbl消費税

        Return dbl税抜金額
    End Function
    ''' <summary>
    ''' Appends every line of the received file to the dated backup file, first creating the BackUP
    ''' folder if it is missing. Several receipts on the same day therefore build up in one backup.
    ''' Returns True only after the whole file has been copied; a read failure is logged and returns
    ''' False. The writer is closed in both cases.
    ''' </summary>
    Private Function fcデータ保存() As Boolean
        Dim stmWriter As System.IO.StreamWriter = Nothing
        Dim strTemp As String

        fcデータ保存 = False

        If Dir(mstr保存フォルダ名, FileAttribute.Directory) = "" Then
            MkDir(mstr保存フォルダ名)
        End If
        stmWriter = New System.IO.StreamWriter(mstrフルパス保存ファイル名, True, System.Text.Encoding.GetEncoding("Shift_JIS"))

        Try
            ' The input is read with the system default encoding and written out as Shift_JIS.
            Using stmReader As New System.IO.StreamReader(mstrフルパス受信ファイル名, System.Text.Encoding.Default)

                Do Until stmReader.EndOfStream
                    strTemp = stmReader.ReadLine()
                    stmWriter.WriteLine(strTemp)
                Loop
            End Using

            fcデータ保存 = True
        Catch ex As Exception
            Call Psbログ出力ERR("fcデータ保存  " & ex.Message)
        Finally
            If Not stmWriter Is Nothing Then
                stmWriter.Close()
                stmWriter = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Reads the renamed file line by line, checks each line and writes it to the product tables.
    ''' Rejected lines go to the day's error file, together with the start time and the names of the
    ''' failed fields. Returns True when the whole file was read, even if some lines were rejected,
    ''' and False only when reading stopped on an exception.
    ''' </summary>
    Private Function fc商品マスター更新() As Boolean
        Dim stmWriter As System.IO.StreamWriter = Nothing
        Dim strTemp As String
        Dim blnOK As Boolean
        Dim strLine As String
        Dim fiLogInfo As FileInfo

        fc商品マスター更新 = False
        mlngErrCnt = 0
        mlngRecCnt = 0

        ' The error file is opened in append mode, so it is created even when no line fails. An
        ' empty file is removed at the end.
        stmWriter = New System.IO.StreamWriter(mstrフルパス保存エラーファイル名, True, System.Text.Encoding.GetEncoding("Shift_JIS"))


        Try
            Using stmReader As New System.IO.StreamReader(mstrフルパス受信ファイル名, System.Text.Encoding.Default)

                Do Until stmReader.EndOfStream
                    strTemp = stmReader.ReadLine

                    ' Fields are split on tabs with a binary compare. fc項目チェック needs at least 21
                    ' of them.
                    mstr商品項目 = Split(strTemp, vbTab, , vbBinaryCompare)

                    ' mlngRecCnt grows only when a row is written. Until the first write succeeds,
                    ' every line whose first field is not numeric is skipped here; after that,
                    ' such a line is checked and rejected.
                    If mlngRecCnt = 0 And IsNumeric(mstr商品項目(0)) = False Then
                        '先頭が数値でない初行はタイトル行と見なす
                    Else

                        blnOK = fc項目チェック()

                        If blnOK Then
                            blnOK = fc商品テーブル更新()
                        Else
                            'エラーの内容をログにも出力
                            Write_Log("fc商品テーブル更新", "▲Update Syohn Failure　不正レコードあり " & mstrフルパス受信ファイル名 & "  商品 " & mtypRestSyohn.var商品コード & "  " & mstrError)
                        End If

                        ' A line counts as an error when either the check or any store write
                        ' fails. After a failed write, mstrError is still the text set by the
                        ' check, which is empty in that case.
                        If blnOK = False Then

                            mlngErrCnt = mlngErrCnt + 1

                            strLine = strTemp & _
                                          vbTab & _
                                          mstrTime & _
                                          vbTab & _
                                          "エラー項目：" & mstrError


                            stmWriter.WriteLine(strLine)
                        End If
                    End If

                Loop
            End Using
            fc商品マスター更新 = True
        Catch ex As Exception
            ' A read exception counts as one more error, so the empty-file cleanup below is
            ' skipped and the function keeps its False value.
            mlngErrCnt = mlngErrCnt + 1
            Call Psbログ出力ERR("fc商品マスター更新  " & ex.Message)
        Finally
            If Not stmWriter Is Nothing Then
                stmWriter.Close()
                stmWriter = Nothing
            End If
        End Try
        If mlngErrCnt = 0 Then
            If Dir(mstrフルパス保存エラーファイル名, FileAttribute.Normal) <> "" Then
                fiLogInfo = New System.IO.FileInfo(mstrフルパス保存エラーファイル名)
                ' Only an empty file is removed. If an earlier run on the same day rejected lines,
                ' the file keeps them and stays.
                If fiLogInfo.Length = 0 Then    '空のファイルは削除
                    Kill(mstrフルパス保存エラーファイル名)
                End If
            End If

            fc商品マスター更新 = True
        End If

    End Function

    ''' <summary>
    ''' Validates the split line, copies it into mtypRestSyohn and normalises it: a blank class or
    ''' maker becomes 0, a blank registration date becomes today, and the three tax fields are
    ''' turned from rates into TAXMF codes. Every failed field name is added to mstrError, separated
    ''' by commas, and the function returns True only when mstrError stays empty. Any runtime error,
    ''' such as a tax rate that is not a number, jumps to the handler and returns False.
    ''' </summary>
    Private Function fc項目チェック() As Boolean
        On Error GoTo UpCHECK_ERR


        Dim strChkStr As String
        Dim lngTaxCode As Long

        fc項目チェック = False
        mstrError = ""
        ' Indexes 0 to 20 are read, so a line needs at least 21 tab-separated fields.
        If (UBound(mstr商品項目) < 20) Then
            mstrError = mstrError & "項目数不正"
        Else
            mtypRestSyohn.var区分 = mstr商品項目(0)
            mtypRestSyohn.var削除フラグ = mstr商品項目(1)
            mtypRestSyohn.var商品コード = mstr商品項目(2)
            mtypRestSyohn.varコード2 = mstr商品項目(3)
            mtypRestSyohn.var部門コード = mstr商品項目(4)
            mtypRestSyohn.varクラスコード = mstr商品項目(5)
            mtypRestSyohn.varメーカーコード = mstr商品項目(6)
            mtypRestSyohn.var仕入先コード = mstr商品項目(7)
            mtypRestSyohn.var売税区分 = mstr商品項目(8)
            mtypRestSyohn.var税抜原価 = mstr商品項目(9)
            mtypRestSyohn.var税込原価 = mstr商品項目(10)
            mtypRestSyohn.var税抜売価 = mstr商品項目(11)
            mtypRestSyohn.var税込売価 = mstr商品項目(12)
            mtypRestSyohn.var登録日 = mstr商品項目(13)
            mtypRestSyohn.var商品名 = mstr商品項目(14)
            mtypRestSyohn.varカナ名 = mstr商品項目(15)
            mtypRestSyohn.var税コード原価の税率 = mstr商品項目(16)
            mtypRestSyohn.var税コード1の税率 = mstr商品項目(17)
            mtypRestSyohn.var税コード2の税率 = mstr商品項目(18)
            mtypRestSyohn.var売単価2税込 = mstr商品項目(19)
            mtypRestSyohn.var売単価2税抜 = mstr商品項目(20)
        End If

        ' Only kind "1" is accepted. Below, the delete flag must be 0 or 1 and the sales tax kind
        ' 0, 1 or 2.
        If mtypRestSyohn.var区分 <> "1" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "区分"
        End If

        If mtypRestSyohn.var削除フラグ <> "0" And mtypRestSyohn.var削除フラグ <> "1" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "削除フラグ"
        End If

        If mtypRestSyohn.var商品コード = "" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "商品コード"
        Else
            If IsNumeric(mtypRestSyohn.var商品コード) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "商品コード"
            End If
        End If

        If mtypRestSyohn.var部門コード = "" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "部門コード"
        Else
            If IsNumeric(mtypRestSyohn.var部門コード) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "部門コード"
            End If
        End If

        If mtypRestSyohn.varクラスコード = "" Then
            mtypRestSyohn.varクラスコード = "0"
        Else
            If IsNumeric(mtypRestSyohn.varクラスコード) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "クラス"
            End If
        End If

        If mtypRestSyohn.varメーカーコード = "" Then
            mtypRestSyohn.varメーカーコード = "0"
        Else
            If IsNumeric(mtypRestSyohn.varメーカーコード) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "メーカー"
            End If
        End If


        If mtypRestSyohn.var売税区分 <> "0" And mtypRestSyohn.var売税区分 <> "1" And mtypRestSyohn.var売税区分 <> "2" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "売税区分"
        End If

        ' The tax-included cost and price are required. The tax-exclusive ones are not checked
        ' here; fc商品テーブル更新 derives them when they are zero.
        If mtypRestSyohn.var税込原価 = "" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "税込原価"
        Else
            If IsNumeric(mtypRestSyohn.var税込原価) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "税込原価"
            End If
        End If

        If mtypRestSyohn.var税込売価 = "" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "税込売価"
        Else
            If IsNumeric(mtypRestSyohn.var税込売価) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "税込売価"
            End If
        End If

        If mtypRestSyohn.var登録日 = "" Then
            mtypRestSyohn.var登録日 = Format(Now, "yyyyMMdd")
        Else
            If IsNumeric(mtypRestSyohn.var登録日) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "登録日"
            End If
        End If

        '商品名が入力されていない
        If mtypRestSyohn.var商品名 = "" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "商品名"
        Else
            'カンマ・シングルクォートを含むか
            strChkStr = Replace(mtypRestSyohn.var商品名, ",", "")
            ' The name is checked for a comma first, and for a single quote only when no comma was
            ' found, so either character rejects the line.
            If strChkStr = mtypRestSyohn.var商品名 Then
                strChkStr = Replace(mtypRestSyohn.var商品名, "'", "")
            End If
            If strChkStr <> mtypRestSyohn.var商品名 Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "商品名不正文字"
            End If
        End If


        '税コード原価の税率
        lngTaxCode = 0

        ' A cost tax rate of 0 or blank falls back to the department's cost tax code from the
        ' department master, and stays blank when the department is not found. Any other value is
        ' mapped: "10" becomes the CD of the TAXMF row whose current rate is 10.
        If mtypRestSyohn.var税コード原価の税率 = "0" OrElse _
                mtypRestSyohn.var税コード原価の税率 = "" Then
            If mtypRestSyohn.var部門コード <> "" Then
                mtypRestSyohn.var税コード原価の税率 = fncGetBumonTaxCode(mtypRestSyohn.var部門コード)
            End If
        Else
            lngTaxCode = FncGetTaxCode(mtypRestSyohn.var税コード原価の税率)
            ' FncGetTaxCode gives 0 when no code was found, which rejects the field.
            If lngTaxCode = 0 Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "税コード原価の税率不正"
            Else
                mtypRestSyohn.var税コード原価の税率 = lngTaxCode
            End If
        End If

        ' Sales tax rate 1 is required and must map to a code.
        If mtypRestSyohn.var税コード1の税率 = "" Then
            If mstrError <> "" Then
                mstrError = mstrError & ","
            End If
            mstrError = mstrError & "税コード1の税率"
        Else
            lngTaxCode = FncGetTaxCode(mtypRestSyohn.var税コード1の税率)
            If lngTaxCode = 0 Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "税コード1の税率不正"
            Else
                mtypRestSyohn.var税コード1の税率 = lngTaxCode
            End If
        End If

        ' Sales price 2 and its tax rate go together. A blank or 0 rate is allowed only when price
        ' 2 is also blank or 0, and the next block allows a blank or 0 price 2 only when the rate
        ' is blank or 0 too.
        If mtypRestSyohn.var税コード2の税率 = "0" OrElse _
                mtypRestSyohn.var税コード2の税率 = "" Then
            If mtypRestSyohn.var売単価2税込 <> "0" AndAlso _
                    mtypRestSyohn.var売単価2税込 <> "" Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "税コード2の税率"
            End If
        Else
            lngTaxCode = FncGetTaxCode(mtypRestSyohn.var税コード2の税率)
            If lngTaxCode = 0 Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "税コード2の税率不正"
            Else
                mtypRestSyohn.var税コード2の税率 = lngTaxCode
            End If
        End If

        If mtypRestSyohn.var売単価2税込 = "0" OrElse _
                mtypRestSyohn.var売単価2税込 = "" Then
            If mtypRestSyohn.var税コード2の税率 <> "0" AndAlso _
                    mtypRestSyohn.var税コード2の税率 <> "" Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "売単価2税込"
            End If
        Else
            If IsNumeric(mtypRestSyohn.var売単価2税込) = False Then
                If mstrError <> "" Then
                    mstrError = mstrError & ","
                End If
                mstrError = mstrError & "売単価2税込不正文字"
            End If
        End If



        If mstrError = "" Then
            Return (True)
        End If
        Exit Function

' The handler logs an empty message and returns False, leaving mstrError as it was built so far.
UpCHECK_ERR:
        Call Psbログ出力ERR("")
        Exit Function

    End Function

    ''' <summary>
    ''' Returns True when the text contains a character that takes two bytes in Shift_JIS, found by
    ''' comparing the character count with the Shift_JIS byte count. For example, 'あA' is 2
    ''' characters but 3 bytes. Otherwise it returns the default False.
    ''' </summary>
    Private Function fc全角を含む文字か(ByVal Value As String) As Boolean
        Dim lngLen As Long
        Dim lngByte As Long

        lngLen = Len(Value)
        lngByte = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(Value)

        If lngLen <> lngByte Then
            '全角文字を含む
            fc全角を含む文字か = True
        End If

    End Function
    ''' <summary>
    ''' Copies the current line into gobjSYOHN.mudtSYOHN(0), with fixed defaults for every column
    ''' the file does not carry. It first clears all the mbln有効 flags and then sets only the listed
    ''' ones. mintTENPO is not touched here, so the store that fc商品テーブル更新 set before the lookup is
    ''' kept.
    ''' </summary>
    Private Sub sb商品項目セット()
        Dim intCnt As Integer
        With gobjSYOHN
            For intCnt = 0 To .mbln有効.Length - 1
                .mbln有効(intCnt) = False
            Next
            '有効化
            .mbln有効(5) = True         '部門
            .mbln有効(8) = True         '税区分
            .mbln有効(10) = True        '課税区分 
            .mbln有効(15) = True        '商品名
            .mbln有効(33) = True        '税種
            .mbln有効(34) = True        '税率
            .mbln有効(35) = True        '税抜定価
            .mbln有効(36) = True        '税込定価
            .mbln有効(138) = True       '原価種
            .mbln有効(139) = True       '税込原価 
            .mbln有効(140) = True       '税抜原価
            .mbln有効(141) = True       '税抜原価 2
            .mbln有効(142) = True       '税込原価 2
        End With

        With gobjSYOHN.mudtSYOHN(0)
            ' The string fields are converted to the record's numeric types here. fc項目チェック has
            ' already made sure that the product code and department are numeric.
            .mintKAISYA = mstr会社                '会社
            .mlngCD = mtypRestSyohn.var商品コード               'コード
            .mlngSCD = 0               '小コード
            .mstrNM = mtypRestSyohn.var商品名                'コード名称
            .mstrKIKAKU = ""            '規格
            .mintBUMON = mtypRestSyohn.var部門コード          '部門
            .mintCLASS = mtypRestSyohn.varクラスコード                '分類
            .mintREPOT = 0                'レポート分類
            .mstrHINBAN = ""            '品番
            .mstrCOLOR = ""             '色
            .mstrSSIZE = ""             'サイズ
            .mintURITAX = mtypRestSyohn.var売税区分               '売上税区分
            .mintSIRTAX = 0               '仕入税区分
            .mintITAK = 0
            .mintSETKUB = 0
            .mintNKUBN1 = 0                '値入区分１
            .mintNKUBN2 = 0                '値入区分２
            .mintPBAISU = 0                '変換倍数
            .mintMIX = 0                    'MIX区分
            .mintTANABAN = 0               '棚番号
            .mlngTANTO = 0               '担当者
            .mintSYUKYU = 0               '週給
            .mdecDOSUU = 0               '度数
            .mdecYOURYOU = 0               '容量
            .mdecIRISUU = 0               '入り数
            .mintTANI = 0               '単位区分
            .mdecTEIKA = 0               '定価
            .mdecIDKIN = 0               '移動単価
            .mdecUKINS = mtypRestSyohn.var税込売価                 '売上金額（税込）
            .mdecUKIN = mtypRestSyohn.var税抜売価                '売上金額（税抜）
            .mdecDKINS = mtypRestSyohn.var税込原価                '原価金額（税込）
            .mdecDKIN = mtypRestSyohn.var税抜原価                 '原価金額（税抜）
            .mdecTUKINS = 0               '特売売価単価（税込）
            .mdecTUKIN = 0               '特売売価単価（税抜）
            .mdecTDKINS = 0               '特売原価単価（税込）
            .mdecTDKIN = 0               '特売原価単価（税抜）
            .mintSIIRE1 = 0               '仕入先１
            .mdecUKINS1 = 0               '売上単価１（税込）
            .mdecUKIN1 = 0               '売上単価１（税抜）
            .mdecDKINS1 = 0               '原価単価１（税込）
            .mdecDKIN1 = 0               '原価単価１（税抜）
            .mintSIIRE2 = 0               '仕入先２
            .mdecUKINS2 = 0               '売上単価２（税込）
            .mdecUKIN2 = 0               '売上単価２（税抜）
            .mdecDKINS2 = 0               '原価単価２（税込）
            .mdecDKIN2 = 0               '原価単価２（税抜）
            .mdecKUKIN1 = 0               '仮売上単価１
            .mdecKUKIN2 = 0               '仮売上単価２
            .mdecKUKIN3 = 0               '仮売上単価３
            .mintUDATE = 0               '売変期間開始日付
            .mintSETDATE = mtypRestSyohn.var登録日               '登録日付
            .mintHENDATE = 0               '変更日付
            ' A delete flag of "1" stamps today as the delete date, and "0" sets the delete date
            ' to 0.
            If mtypRestSyohn.var削除フラグ = "1" Then
                .mintDELDATE = Format(Now, "yyyyMMdd")  '削除日付
            Else
                .mintDELDATE = 0   '削除日付
            End If
            .mintKOSDATE = 0               '更新日付
            .mintKOSTIME = 0               '更新時刻
            .mintTNMTNO = gintIni端末
            .mstrPGMID = My.Application.Info.AssemblyName        'PGMID
            .mintSSDATE = 0               'シーズン開始日
            .mintESDATE = 0               'シーズン終了日
            .mintCOLONO = 0               'カラーコード名
            .mintSIZENO = 0               'サイズコード名
            .mintKISETU = 0               '季節
            .mintGENKA = 0               '原価計上方法
            .mintPRES = 0               '売価計上方法
            .mintKIKAKCD1 = 0               '規格マスターキー１
            .mintKIKAKCD2 = 0               '規格マスターキー２
            .mintKIKAKCD3 = 0               '規格マスターキー３
            .mintKIKAKCD4 = 0               '規格マスターキー４
            .mintKIKAKCD5 = 0               '規格マスターキー５
            .mintKIKAKCD6 = 0               '規格マスターキー６
            .mintHINKUBN1 = 0               '品区分１
            .mintHINKUBN2 = 0               '品区分２
            .mdecZKOSU = 0               '在庫・数量
            .mdecZDKEI = 0               '在庫・原価計
            .mdecZUKEI = 0               '在庫・売価計
            .mstrOPEN1 = ""               'オープン枠１
            .mintKINKYU = 0               '緊急区分
            .mintKDATE = 0               '緊急更新日付
            ' After fc項目チェック these three fields hold TAXMF codes, not the rates from the file.
            .mintTAXNO_D = mtypRestSyohn.var税コード原価の税率               '税区分(原価)
            .mintTAXNO = mtypRestSyohn.var税コード1の税率               '税区分(売価1)
            .mintTAXNO2 = mtypRestSyohn.var税コード2の税率               '税区分(売価2)
            .mdecUKINS_K2 = mtypRestSyohn.var売単価2税込               '売上単価2(税込）
            .mdecUKIN_K2 = mtypRestSyohn.var売単価2税抜               '売上単価2(税抜）
        End With


    End Sub
    ''' <summary>
    ''' Inserts the current line as a new product row. Parameter 32 sets the history mode passed to
    ''' gobjSYOHN: 0 when the parameter is 0, and 1 otherwise.
    ''' </summary>
    Private Function fc商品新規() As Boolean
        Dim blnRet As Boolean


        Call sb商品項目セット()

        If mint商品変更履歴取得パラメータ = 0 Then
            gobjSYOHN.mintSyohnPR_Mode = 0                     '0:MATE_UTL,1:RECALCPR ,2:印刷ONLY
        Else
            gobjSYOHN.mintSyohnPR_Mode = 1                     '0:MATE_UTL,1:RECALCPR ,2:印刷ONLY
        End If
        gobjSYOHN.mintSyohnPR_TNMTNO = gintIni端末                 '端末名
        gobjSYOHN.mstrSyohnPR_PGMID = "H0131MT"            'PGM_ID

        blnRet = gobjSYOHN.fnc商品_新規()
        Return blnRet
    End Function

    ''' <summary>
    ''' Updates the existing product row, stamping today as the change and update dates and the
    ''' current time as HHmmss. The history mode is 0 when parameter 32 is 0, and 2 otherwise.
    ''' </summary>
    Private Function fc商品更新() As Boolean
        Dim blnRet As Boolean

        Call sb商品項目セット()

        With gobjSYOHN
            .mudtSYOHN(0).mintHENDATE = Format(Now, "yyyyMMdd")               '変更日付
            .mudtSYOHN(0).mintKOSDATE = Format(Now, "yyyyMMdd")               '更新日付
            .mudtSYOHN(0).mintKOSTIME = Format(Now, "HHmmss")               '更新時刻

            If mint商品変更履歴取得パラメータ = 0 Then
                .mintSyohnPR_Mode = 0                     '0:MATE_UTL,1:RECALCPR ,2:印刷ONLY
            Else
                .mintSyohnPR_Mode = 2                     '0:MATE_UTL,1:RECALCPR ,2:印刷ONLY
            End If
            .mintSyohnPR_TNMTNO = gintIni端末                 '端末名
            .mstrSyohnPR_PGMID = "H0131MT"            'PGM_ID

            blnRet = .fnc商品_変更()
        End With
        Return blnRet
    End Function

    ''' <summary>
    ''' Writes the checked line to the product master for each target store and, when the item is
    ''' active and has a cost, to the last-purchase table. It first converts the department, then
    ''' derives any missing tax-exclusive amounts, then builds the store list in gdtbTenpo. It
    ''' returns False at the first failed write, and the stores already written stay as they are.
    ''' </summary>
    Private Function fc商品テーブル更新() As Boolean

        Dim blnRet As Boolean
        Dim intCnt As Integer
        Dim dblTemp As Double
        Dim rowWork2 As DataRow
        Dim strRet As String

        ' With a conversion row of SUB 12 and VALUE1 305, department 305 becomes 12, and the next
        ' line with 305 takes 12 from the cache. A department without a matching row is kept as it
        ' is.
        If mbln部門変換 Then
            If mtypRestSyohn.var部門コード = mint直前部門 Then
                mtypRestSyohn.var部門コード = mint直前部門変換後
            Else

                For intCnt = 0 To UBound(gobjSName.mudtSNAME)

                    If mtypRestSyohn.var部門コード = gobjSName.mudtSNAME(intCnt).mdecVALUE1 Then

                        mint直前部門 = mtypRestSyohn.var部門コード
                        mint直前部門変換後 = gobjSName.mudtSNAME(intCnt).mlngSUB
                        mtypRestSyohn.var部門コード = mint直前部門変換後
                        Exit For
                    End If
                Next

            End If
        End If

        ' A tax-exclusive amount is derived only when the tax-included one is nonzero and the
        ' given one is zero or blank. Prices are rounded to whole units and the cost to 2
        ' decimals, each using its own tax code.
        If mtypRestSyohn.var税込売価 <> 0 And
           Val(mtypRestSyohn.var税抜売価) = 0 Then
            dblTemp = fc税抜価格計算(mtypRestSyohn.var税込売価, 0, mtypRestSyohn.var税コード1の税率)
            mtypRestSyohn.var税抜売価 = dblTemp
        End If

        If mtypRestSyohn.var税込原価 <> 0 And
           Val(mtypRestSyohn.var税抜原価) = 0 Then
            dblTemp = fc税抜価格計算(mtypRestSyohn.var税込原価, 2, mtypRestSyohn.var税コード原価の税率)
            mtypRestSyohn.var税抜原価 = dblTemp
        End If

        If mtypRestSyohn.var売単価2税込 <> 0 And
           Val(mtypRestSyohn.var売単価2税抜) = 0 Then
            dblTemp = fc税抜価格計算(mtypRestSyohn.var売単価2税込, 0, mtypRestSyohn.var税コード2の税率)
            mtypRestSyohn.var売単価2税抜 = dblTemp
        End If

        '商品テーブル更新
        If mint商品店別対応パラメータ = 1 Then 'パラメータON
            '店舗 "0" で更新
            gdtbTenpo.Rows.Clear()
            ' With parameter 40 set to 1, a single row is written for store 0, with tenpo lock 1.
            rowWork2 = gdtbTenpo.NewRow

            rowWork2("CD") = "0"
            gdtbTenpo.Rows.Add(rowWork2)

            gobjSYOHN.mintSyohnTenpoLock = 1    '商品マスター作成時に使用するモード
            '--------------------------------------------

        Else        'パラメータOFF
            ' Otherwise, when parameter 27 is 0, only the store of the register folder is written;
            ' any other value loads the company's store list through gobjTENPO.
            If mint商品緊急登録パラメータ = 0 Then
                'メモリー上, 店舗を設定
                gdtbTenpo.Rows.Clear()
                rowWork2 = gdtbTenpo.NewRow

                rowWork2("CD") = mstr店舗
                gdtbTenpo.Rows.Add(rowWork2)

            Else
                '経営資源対応
                With gobjTENPO
                    .mintKAISYA = gintIni会社
                    Call .fncSQL_DataTable_DataGridIndex_Get(gdtbTenpo)
                End With
            End If

            gobjSYOHN.mintSyohnTenpoLock = 0    '商品マスター作成時に使用するモード

        End If
        '-----------------------------------------------------------------------------------------------------------------------
        For Each rowWork2 In gdtbTenpo.Rows
            ' Each store gets its own lookup. No row means an insert and an existing row means an
            ' update, and each success adds one to mlngRecCnt.
            With gobjSYOHN

                ' The record is cleared and given the key of company, product code and store
                ' before fnc商品_get is called.
                Call .sub商品_Clear_All

                .mudtSYOHN(0).mintKAISYA = mstr会社
                .mudtSYOHN(0).mlngCD = mtypRestSyohn.var商品コード
                .mudtSYOHN(0).mintTENPO = rowWork2("CD")
                blnRet = .fnc商品_get()
                If blnRet = False Then

                    blnRet = fc商品新規()
                    strRet = "Insert"

                Else        '既存データあり

                    blnRet = fc商品更新()
                    strRet = "Update"

                End If
                If blnRet = False Then
                    Return False
                End If
                mlngRecCnt = mlngRecCnt + 1
                Write_Log("fc商品テーブル更新", "  Syohn " & strRet & "  商品 " & mtypRestSyohn.var商品コード & "  店舗 " & rowWork2("CD"))


            End With
        Next
        '経営資源対応
        '削除フラグ = 0(削除フラグがOFFの時のみ)   and     税込み原価がゼロでない時のみ
        If mtypRestSyohn.var削除フラグ = "0" And
            mtypRestSyohn.var税込原価 <> 0 Then

            ' The last-purchase record uses the registration date as its date, and it is written
            ' once for each store in the same list.
            With gobjLASTSIIRE
                .mintKAISYA = mstr会社                   '会社コード
                .mlngJAN = mtypRestSyohn.var商品コード                   '商品コード
                .mintLDATE = mtypRestSyohn.var登録日                   '更新日付
                .mintSIIRE = mtypRestSyohn.var仕入先コード         '仕入先
                .mdecDKIN = mtypRestSyohn.var税抜原価                     '税抜金額原価
                .mdecDKINS = mtypRestSyohn.var税込原価                      '税込金額原価
                .mdecUKIN = mtypRestSyohn.var税抜売価                      '売単価（税抜）
                .mdecUKINS = mtypRestSyohn.var税込売価                     '売単価（税込）

                .mintTNMTNO = gintIni端末                   '端末名
                .mstrPGMID = My.Application.Info.AssemblyName            'PGM_ID

                For Each rowWork2 In gdtbTenpo.Rows
                    .mintTENPO = rowWork2("CD")
                    blnRet = gobjLASTSIIRE.Fnc最終仕入書込み()
                    If blnRet = False Then
                        Return False
                    End If

                Next
            End With

        End If

        fc商品テーブル更新 = True

    End Function


    ''' <summary>
    ''' Removes the renamed received file so that it is not read again in the next run. A missing
    ''' file is ignored.
    ''' </summary>
    Private Sub sb受信ファイル削除()

        If Dir(mstrフルパス受信ファイル名, FileAttribute.Normal) <> "" Then    '商品マスター
            Kill(mstrフルパス受信ファイル名)
        End If

    End Sub
    ''' <summary>
    ''' Wraps a value in single quotes after trimming trailing spaces, so "AB  " gives 'AB'. The
    ''' text inside is not changed in any other way.
    ''' </summary>
    Private Function fc文字かこみ(ByVal strDATA As Object) As String
        Dim strWork As String
        strWork = "'" & RTrim(strDATA) & "'"
        fc文字かこみ = strWork
    End Function

    '#Region "端数処理(設定した区分により端数処理)"
    '----------------------------------------------------------------
    '   機　能：区分指定により数値の端数処理を行う。
    '   返り値：[Double]    ：端数処理後の数値
    '   機能説明：
    '   備　考：
    '----------------------------------------------------------------
    Public Function Pfc端数処理(ByVal int区分 As Integer, _
                               ByVal dbl数値 As Double, _
                               ByVal int少数部桁数 As Integer) As Double
        ' Mode 0 truncates toward zero, 1 rounds halves away from zero and 2 rounds away from
        ' zero, each at the given number of decimals. Any other mode returns 0 rather than the
        ' value.
        Select Case int区分
            Case 0 '切り捨て
                Pfc端数処理 = Pfc切り捨て(dbl数値, int少数部桁数)
            Case 1 '四捨五入
                Pfc端数処理 = Pfc四捨五入(dbl数値, int少数部桁数)
            Case 2 '切り上げ
                Pfc端数処理 = Pfc切り上げ(dbl数値, int少数部桁数)
            Case Else
                Pfc端数処理 = 0
        End Select
        Exit Function


    End Function
    '----------------------------------------------------------------
    '   機　能：数値の四捨五入を行う。
    '   返り値：[Double]    ：四捨五入後の数値
    '   機能説明：
    '       四捨五入後の結果を返す
    '   備　考：
    '----------------------------------------------------------------
    Public Function Pfc四捨五入(ByVal dbl数値 As Double, _
                                ByVal int少数部桁数 As Integer) As Double
        Dim dbl乗数 As Double
        Dim ret As Double

        dbl乗数 = 10 ^ int少数部桁数

        ' Halves round away from zero: at 0 decimals, 12.5 gives Int(13.0) = 13 and -12.5 gives
        ' Fix(-13.0) = -13.
        If dbl数値 >= 0 Then
            ret = Int(dbl数値 * dbl乗数 + 0.5) / dbl乗数
        Else
            ret = Fix(dbl数値 * dbl乗数 - 0.5) / dbl乗数
        End If

        Return ret
    End Function
    '----------------------------------------------------------------
    '   機　能：数値の小数部回数指定の切り捨てを行う。
    '   返り値：[Double]    ：切り捨て後の数値
    '   機能説明：
    '       数値の小数部回数指定の切り捨てを行う。
    '   備　考：
    '----------------------------------------------------------------
    Public Function Pfc切り捨て(ByVal dbl数値 As Double, _
                                ByVal int少数部桁数 As Integer) As Double
        Dim dbl乗数 As Double

        dbl乗数 = 10 ^ int少数部桁数

        ' Truncates toward zero: at 2 decimals, 1.239 gives 1.23, and -1.239 gives Ceiling(-123.9)
        ' / 100 = -1.23.
        If dbl数値 > 0 Then
            Return Math.Floor(dbl数値 * dbl乗数) / dbl乗数
        Else
            Return Math.Ceiling(dbl数値 * dbl乗数) / dbl乗数
        End If

    End Function

    '----------------------------------------------------------------
    '   機　能：数値の小数部回数指定の切り上げを行う。
    '   返り値：[Double]    ：切り上げ後の数値
    '   機能説明：
    '       数値の小数部回数指定の切り上げを行う。
    '   備　考：
    '----------------------------------------------------------------
    Public Function Pfc切り上げ(ByVal dbl数値 As Double, _
                                ByVal int少数部桁数 As Integer) As Double
        Dim dbl乗数 As Double

        dbl乗数 = 10 ^ int少数部桁数

        ' Moves away from zero: at 2 decimals, 1.231 gives 1.24 and -1.231 gives -1.24.
        If dbl数値 > 0 Then
            Return Math.Ceiling(dbl数値 * dbl乗数) / dbl乗数
        Else
            Return Math.Floor(dbl数値 * dbl乗数) / dbl乗数
        End If


    End Function

    '#Region "ログ出力処理"
    '------------------------------------------------------------------------------
    ' 機能      : ログ出力処理
    ' 返り値    : なし
    '
    ' 機能説明  : 　
    ' 　　　　　　　1.ログファイル名は[yyyyMMdd_アセンブリ名.LOG]とします。
    ' 　　　　　　　2.ログフォルダは初期設定のLOG_PATHを使用します。
    'strFunctionはログの項目名 
    ' 　　　　　　　
    '
    ' 備考      :
    '------------------------------------------------------------------------------
    '外部から呼び出し可能なログ出力処理
    Public Sub Write_Log(ByVal strFunction As String, _
                         ByVal strMessage As String)

        Dim strLogFileFullPath As String    'ログファイルのフルパス

        strLogFileFullPath = gstrIniLOG_PATH & "\" & Today.ToString("yyyyMMdd_") & My.Application.Info.AssemblyName & ".LOG"


        ' Each entry starts with the timestamp and the function name padded to 18 characters,
        ' followed by the message.
        Const LOG_FORMAT As String = "{0:yyyy/MM/dd HH:mm:ss}  {1,-18}"     'ログの先頭に何を付加するか
        Dim strLog As String

        strLog = String.Format(LOG_FORMAT, Now, strFunction) & strMessage & vbCrLf
        Try
            ' Entries are appended, and any failure is swallowed, so logging never stops the
            ' batch.
            My.Computer.FileSystem.WriteAllText(strLogFileFullPath, strLog, True, System.Text.Encoding.Default)
        Catch ex As Exception
        End Try

    End Sub

    '----------------------------------------------------------------
    '   機　能：指定されたディレクトリー内の[yyyyMMdd_]で始まり
    '           [strFileType]を含むファイル名で指定されたyyyyMMddよりも
    '               古い場合には削除する。
    '    strSerchDir    :検索ディレクトリー
    '    strFileType    :削除対象のファイル内で検索する内容
    '    intYYYYMMDD    :削除対象のファイルの日付
    '   機能説明：
    '   備　考：
    '----------------------------------------------------------------
    Public Sub DeleteOldyyyyMMddFile(strSerchDir As String, strFileType As String, intOldyyyyMMdd As Integer)
        ' Deletes the date-prefixed files that match a search pattern and are older than a given
        ' date. The stars are removed from the pattern to get the text searched for in each name:
        ' "*_APP.LOG" gives "_APP.LOG", and a name made of eight digits followed by that text has
        ' it at position 8.
        Dim intStart As Integer
        Dim strTypeRemovedStar As String

        strTypeRemovedStar = strFileType.Replace("*", "")

        '検索元のディレクトリー指定チェック
        If System.IO.Directory.Exists(strSerchDir) = False Then
            Exit Sub
        End If

        Dim fi As System.IO.FileInfo
        Dim strFoundFileFullPath As String
        For Each strFoundFileFullPath In My.Computer.FileSystem.GetFiles(strSerchDir, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, strFileType)
            fi = My.Computer.FileSystem.GetFileInfo(strFoundFileFullPath)
            intStart = fi.Name.IndexOf(strTypeRemovedStar)
            '"yyyyMMdd_"で始まるファイルを検索
            If intStart >= 8 Then
                ' The numeric check on everything before the type text, together with a position
                ' of at least 8, means the name starts with at least eight digits. Only the first
                ' eight are compared, as an integer, with intOldyyyyMMdd.
                If IsNumeric(fi.Name.Substring(0, intStart)) Then
                    If CInt(Val(fi.Name.Substring(0, 8))) < intOldyyyyMMdd Then
                        My.Computer.FileSystem.DeleteFile(strFoundFileFullPath)
                    End If
                End If
            End If
        Next
    End Sub

    '----------------------------------------------------------------
    '   機　能：ログ出力処理の簡略版
    '   返り値：無し
    '   機能説明：
    '   備　考：
    '----------------------------------------------------------------
    Public Sub Psbログ出力(ByVal vsTitle As String)
        ' Logs with a full-width space in the function column.
        Write_Log("　", vsTitle)
    End Sub

    Public Sub Psbログ出力ERR(ByVal vlErrSource As String, Optional ByVal vMSGOBJ As Object = Nothing)
        ' Logs under the error tag; only the first argument is written.
        Write_Log("▲エラー　", vlErrSource)
    End Sub

#Region "部門から、税コード取出"
    ''' <summary>
    ''' Returns the department's cost tax code as text, or an empty string when the department is
    ''' not found for the configured company.
    ''' </summary>
    Private Function fncGetBumonTaxCode(ByRef intBumon As Integer) As String
        Dim strRet As String

        strRet = ""
        With gobjBumon
            ReDim .mudtBUMON(0)
            .mudtBUMON(0).mintKAISYA = gintIni会社
            .mudtBUMON(0).mintCD = intBumon
            If .fnc部門_get() Then
                strRet = .mudtBUMON(0).mintTAXNO_D   '更新しようとしているレコードが存在する
            End If
        End With
        Return strRet


    End Function
#End Region
    ''' <summary>
    ''' Maps a tax rate to a TAXMF code. It selects the company's rows whose current rate equals the
    ''' given rate, using RITU2 from the change date on and RITU1 before it, and returns the CD of
    ''' the first row as text. It returns 0 when the query fails, and a rate that is not a number
    ''' fails already when it is passed to this Long parameter.
    ''' </summary>
    Private Function FncGetTaxCode(ByVal lngTaxRate As Long) As String
        Dim blnRet As Boolean
        Dim strSQL As String
        Dim lngTaxCode As Long = 0

        strSQL = Nothing

        blnRet = False

        strSQL = " SELECT * "
        strSQL = strSQL & " FROM TAXMF "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA  = " & gintIni会社

        If Format(Now, "yyyyMMdd") >= mlngZDATE Then
            strSQL = strSQL & "    AND RITU2  = " & lngTaxRate
        Else
            strSQL = strSQL & "    AND RITU1  = " & lngTaxRate
        End If


        blnRet = gobjTaxmf.fncSQL_DataTable_EXEC(strSQL)

        If blnRet = True Then

            lngTaxCode = CInt(gobjTaxmf.mDBTable.Rows(0).Item("CD"))
        End If


        Return lngTaxCode


    End Function

    ''' <summary>
    ''' Does the reverse of FncGetTaxCode: returns the current rate for a TAXMF code, or 0 when the
    ''' query fails, in which case fc税抜価格計算 removes no tax.
    ''' </summary>
    Public Function FncGetTaxRate(ByVal intCD As Integer) As Long

        Dim blnRet As Boolean
        Dim strSQL As String
        Dim lngTaxRate As Long = 0

        strSQL = Nothing

        blnRet = False

        strSQL = " SELECT * "
        strSQL = strSQL & " FROM TAXMF "
        strSQL = strSQL & " WHERE "
        strSQL = strSQL & "       KAISYA  = " & gintIni会社
        strSQL = strSQL & "    AND CD     = " & intCD


        blnRet = gobjTaxmf.fncSQL_DataTable_EXEC(strSQL)

        If blnRet = True Then

            If Format(Now, "yyyyMMdd") >= mlngZDATE Then
                lngTaxRate = CInt(gobjTaxmf.mDBTable.Rows(0).Item("RITU2"))
            Else
                lngTaxRate = CInt(gobjTaxmf.mDBTable.Rows(0).Item("RITU1"))
            End If

        End If


        Return lngTaxRate


    End Function

    ''' <summary>
    ''' Passes every file in the register folder to Syori_Janal, which picks out the journal files
    ''' by name. An error ends the loop for this register and is only logged.
    ''' </summary>
    Private Sub Syori_PosJournal(ByVal str入力フォルダー名 As String, _
    ByVal str会社 As String, ByVal str店 As String, ByVal strレジ As String)
        Try
            If System.IO.Directory.Exists(str入力フォルダー名) = False Then Exit Sub

            Dim strFullFile As String
            For Each strFullFile In My.Computer.FileSystem.GetFiles(str入力フォルダー名)

                Call Syori_Janal(strFullFile,
                                    str入力フォルダー名, str会社, str店, strレジ)
            Next
        Catch ex As Exception
            Write_Log("Syori_PosJournal", "★Error : " & ex.Message)
        End Try
    End Sub

#Region "ファイルリネイム"
    ''' <summary>
    ''' Renames a file within its folder and returns True on success. A failure is logged and
    ''' returns False instead of throwing.
    ''' </summary>
    Private Function fncReName(ByVal strFileName As String, _
                    ByVal strReFileName As String) As Boolean

        Try
            My.Computer.FileSystem.RenameFile(strFileName, strReFileName)
            Write_Log("fncReName", "◎ReName Success   FileName = " & strFileName)
            fncReName = True
        Catch ex As Exception
            Write_Log("fncReName", "▲ReName Failure   FileName = " & strFileName)
            fncReName = False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Claims a journal file by renaming NAME-JOURNAL.TXT to the upper-case NAME-REN-JOURNAL.TXT,
    ''' then merges it into the journal folder and deletes it once the merge succeeds. A file that
    ''' already ends in -REN-JOURNAL.TXT from an earlier run is merged without renaming. Any other
    ''' file, such as the product file, returns False and is left untouched.
    ''' </summary>
    Private Function Syori_Janal(ByVal strFileFullName As String, ByVal str入力フォルダー名 As String, ByVal str会社 As String, ByVal str店 As String, ByVal strレジ As String) As Boolean
        Try
            Dim strRename As String = ""
            Dim blnReName As Boolean = False
            Dim fi As System.IO.FileInfo
            Dim strFile_UP As String
            fi = My.Computer.FileSystem.GetFileInfo(strFileFullName)
            strFile_UP = fi.Name.ToUpper()
            ' IndexOf must be above 0, so a name that starts with the marker is ignored. For
            ' example, 'A01-journal.txt' becomes 'A01-REN-JOURNAL.TXT'.
            If 0 < strFile_UP.IndexOf("-REN-JOURNAL.TXT") Then
                '既にレネーム済み
                strRename = strFile_UP
                blnReName = True
            End If
            If blnReName = False AndAlso
               0 < strFile_UP.IndexOf("-JOURNAL.TXT") Then
                strRename = strFile_UP.Replace("-JOURNAL.TXT", "-REN-JOURNAL.TXT")
                blnReName = fncReName(strFileFullName, strRename)
            End If

            If blnReName Then
                Dim strRenameFull As String
                strRenameFull = fi.DirectoryName & "\" & strRename
                '指定されたフォルダーのジャーナルに追記する
                If AppendJanal(strRenameFull, _
                                gstrDirJanal, str会社, str店, strレジ) Then
                    'ジャーナルの追記に成功したならファイルを削除する
                    System.IO.File.Delete(strRenameFull)
                End If
                ' True means the file was claimed. A failed merge still returns True and leaves
                ' the renamed file for the next run.
                Syori_Janal = True
            Else
                Syori_Janal = False
            End If
        Catch ex As Exception
            Syori_Janal = False
            Write_Log("Syori_Janal", "★Error : " & ex.Message & "  File=" & strFileFullName)
        End Try
    End Function
    ''' <summary>
    ''' Copies each line of a claimed journal into the journal file for its prefix and register,
    ''' skipping lines whose key is already in that file, and puts tabs between the fixed fields.
    ''' Target files are opened in append mode and set read-only again when finished. Returns True
    ''' when the source was read to the end; an index failure or an exception gives False, so
    ''' Syori_Janal keeps the source.
    ''' </summary>
    Private Function AppendJanal(ByVal strSocFile As String, ByVal strDirJanal As String, ByVal str会社 As String, ByVal str店 As String, ByVal strレジ As String) As Boolean
        Dim strSoc As String = ""                   'リネームしたファイルコピー元のCSV
        Dim strDestFile As String = ""              'ジャーナルファイル名
        Dim strSerchKey As String = ""           '年月日序数の検索キー
        Dim stmWriter As System.IO.StreamWriter = Nothing       'ジャーナルWRITE
        Dim strWorkDestFile As String = ""              '
        Dim iCnt As Integer = 0

        ' strDirJanal must not be empty, because its last character is read.
        If strDirJanal(strDirJanal.Length - 1) <> "\"c Then
            '終わりが￥で無い場合は￥をつける
            strDirJanal = strDirJanal & "\"
        End If
        Try
            Using stmReader As StreamReader = New StreamReader(strSocFile, System.Text.Encoding.Default)
                Do Until stmReader.EndOfStream
                    strSoc = stmReader.ReadLine()
                    '対象のファイル名
                    strDestFile = strDirJanal & strSoc.Substring(0, 6) & "-K" & _
                                                    str会社 & "T" & str店 & "R" & strレジ & ".JNL"
                    ' The target name is the line's first six characters, then -K, the company, T,
                    ' the five-digit store, R, the three-digit register and .JNL. For example,
                    ' 'ABCDEF' with company 1, store 00012 and register 003 gives
                    ' ABCDEF-K1T00012R003.JNL. One source can feed several targets, and each
                    ' switch closes the previous target and loads the keys of the new one.
                    If strWorkDestFile <> strDestFile Then
                        If stmWriter IsNot Nothing Then
                            stmWriter.Close()
                            stmWriter = Nothing
                            '書き込みが完了したなら読み取り専用属性にする
                            File.SetAttributes(strWorkDestFile, File.GetAttributes(strWorkDestFile) Or FileAttributes.ReadOnly)
                        End If

                        ' MakeIndex must run before the writer opens, because it clears the
                        ' read-only flag and fills mlngKey for the new target.
                        If MakeIndex(strDestFile) <> 0 Then
                            Return False
                        End If
                        stmWriter = New StreamWriter(strDestFile, True, System.Text.Encoding.UTF8)
                        stmWriter.NewLine = vbCrLf
                    End If
                    ' The key joins characters 6–7 with characters 16–26 of the untabbed line.
                    ' MakeIndex reads the same characters from the stored tabbed lines, so
                    ' BinarySearch finds a line that is already stored, and a negative result
                    ' means the line is new.
                    strWorkDestFile = strDestFile

                    '年月日序数のキーを作成する
                    strSerchKey = strSoc.Substring(6, 2) & _
                                        strSoc.Substring(16, 11)
                    '同じ年月日序数のジャーナルが無い場合
                    If 0 > Array.BinarySearch(mlngKey, CLng(strSerchKey)) Then

                        '項目にタブをつける
                        stmWriter.WriteLine(AddTab(strSoc))
                        iCnt = iCnt + 1
                    End If
                Loop
            End Using
            AppendJanal = True
            Write_Log("AppendJanal", "◎Append Success " & strSocFile & " 件数 = " & iCnt)
        Catch ex As Exception
            Write_Log("AppendJanal", "■Append Failure " & strSocFile & "  " & ex.Message)
        Finally
            ' The last open target is closed and marked read-only here, even after an exception.
            If stmWriter IsNot Nothing Then
                stmWriter.Close()
                stmWriter = Nothing
                '書き込みが完了したなら読み取り専用属性にする
                File.SetAttributes(strDestFile, File.GetAttributes(strDestFile) Or FileAttributes.ReadOnly)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Loads the keys of an existing journal file into mlngKey and sorts them for BinarySearch. A
    ''' missing file gives an empty array and a result of 0. Returns -2 when reading fails, and the
    ''' default 0 otherwise.
    ''' </summary>
    Private Function MakeIndex(ByVal strFileName As String) As Integer
        Dim strTarget As String = ""
        Dim i As Integer = 0
        Dim strKey As String = ""
        Dim lngFileSize As Long
        Dim intLineCnt As Integer

        If Not System.IO.File.Exists(strFileName) Then     'ファイルのみ
            ReDim mlngKey(-1)
            Return 0
        Else
            '書き込みがある場合は読み取り専用を解除
            File.SetAttributes(strFileName, File.GetAttributes(strFileName) And Not FileAttributes.ReadOnly)
            lngFileSize = My.Computer.FileSystem.GetFileInfo(strFileName).Length
            ' The number of slots is the file size divided by 79 bytes, so 7900 bytes gives 100
            ' slots. A file with more lines than that overruns the array, and the read ends in the
            ' catch with -2.
            intLineCnt = lngFileSize \ C_RecSize_JANAL  'レコード数設定
            ReDim mlngKey(0 To intLineCnt - 1)          'ファイルに含まれる年月日序数をキーにする
        End If

        Try
            Using stmReader As StreamReader = New StreamReader(strFileName, System.Text.Encoding.UTF8)
                Do Until stmReader.EndOfStream
                    strTarget = stmReader.ReadLine()

                    ' In a stored line, positions 6–7, 19–26 and 28–30 hold source characters 6–7,
                    ' 16–23 and 24–26, because AddTab put tabs at positions 8, 14, 18 and 27
                    ' before them. The key therefore equals the one AppendJanal builds from the
                    ' raw line.
                    strKey = strTarget.Substring(6, 2) & strTarget.Substring(19, 8) & strTarget.Substring(28, 3)
                    '個々の行から検索キーとなる年日序数を取り出す
                    mlngKey(i) = CLng(strKey)
                    i = i + 1
                Loop
            End Using

            ' Slots left unfilled stay 0 and sort to the front; BinarySearch needs this sorted
            ' order.
            Array.Sort(mlngKey)
        Catch ex As Exception
            MakeIndex = -2
            Write_Log("MakeIndex", "■MakeIndex Failure " & strFileName & "  " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Splits a fixed-width journal line into fields of 8, 5, 3, 8, 3 and 2 characters plus the
    ''' rest, joined by tabs. The line needs at least 29 characters.
    ''' </summary>
    Private Function AddTab(ByVal strSoc As String) As String

        AddTab = strSoc.Substring(0, 8) & vbTab &         '処理年月日
                        strSoc.Substring(8, 5) & vbTab &        '取引先コード
                        strSoc.Substring(13, 3) & vbTab &       '部門目コード
                        strSoc.Substring(16, 8) & vbTab &       '伝票No
                        strSoc.Substring(24, 3) & vbTab &       'レジ#
                        strSoc.Substring(27, 2) & vbTab &
                        strSoc.Substring(29, strSoc.Length - 29)       'ファイル終

    End Function
    ''' <summary>
    ''' Pads or cuts text to exactly intWidth bytes in Shift_JIS. The code treats a trailing '・' as
    ''' a two-byte character cut in half: it drops the last byte and appends a space, so the byte
    ''' count stays intWidth. For width 5 and 'あいう', which is 6 bytes, the result is 'あい' followed
    ''' by a space.
    ''' </summary>
    Public Function GetFixedByteSize(ByVal strSorce As String, ByVal intWidth As Integer) As String

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim bytes() As Byte = enc.GetBytes(strSorce.PadRight(intWidth))
        Dim buf As String = enc.GetString(bytes, 0, intWidth)

        'バッファーを取得した後に文字列末が想定の範囲から読み込みが溢れる時は最終文字を読み込む
        If buf.EndsWith("・") Then
            buf = enc.GetString(bytes, 0, intWidth - 1)
            If enc.GetByteCount(buf) < intWidth Then
                buf += " "
            End If
        End If

        Return buf
    End Function

    ''' <summary>
    ''' 指定されたディレクトリーの会社レジスター以下のレジ番号のディレクトリーまでのパス
    ''' </summary>
    ''' <param name="row">更新するレコード</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRegDir(ByVal row As DataRow, _
                               ByVal strPathRoot As String) As String

        ' Builds the register folder path with a trailing backslash, in the same layout Main uses.
        ' Root 'C:\ROOT' with company 1, store 12 and register 3 gives
        ' C:\ROOT\KAISYA1\TEN00012\REG003\. The root is trimmed first and must not be empty.
        Dim tempFtpRoot As String

        tempFtpRoot = Trim(strPathRoot)
        If tempFtpRoot(tempFtpRoot.Length - 1) <> "\"c Then
            '終わりが￥で無い場合は￥をつける
            tempFtpRoot = tempFtpRoot & "\"
        End If
        Return tempFtpRoot & "KAISYA" & row("KAISYA").ToString _
             & "\TEN" & Format(row("TENPO"), "00000") _
             & "\REG" & Format(row("CD"), "000") _
             & "\"

    End Function

End Module
