Imports MySqlConnector

Namespace clsCommDB
    ''' <summary>
    ''' 共通処理: 初期設定.xml の読込み、データベース接続、SQL の実行とエラーログ
    ''' </summary>
    Public Class mclsCommDB

        ''初期設定.xml 可変データ
        Structure XmlIniData
            ''' <summary>
            ''' XmlSerializer fills these public fields from child elements of the same name.
            ''' Renaming a field changes which element is read, and an element absent from the file
            ''' leaves its field at the type's default.
            ''' </summary>
            Dim Xml会社 As Integer
            Dim Xml店舗 As Integer
            Dim Xml名称 As String
            Dim Xml端末 As Integer
            Dim Xml端末名称 As String
            Dim Xml担当者 As Long
            Dim Xml複数起動 As Integer
            Dim Xmlオラクル As String           '接続文字列
            Dim XmlCSV_READ_PATH As String
            Dim XmlCSV_READ_PATHLast As String
            Dim XmlCSV_READ_Last As Integer
            Dim XmlCSV_WRITE_PATH As String
            Dim XmlCSV_WRITE_PATHLast As String
            Dim XmlCSV_WRITE_Last As Integer
            Dim XmlEXCEL_PATH As String
            Dim XmlPDF_PATH As String
            Dim XmlLOG_PATH As String           'ログフォルダ
            Dim XmlLOG As String
            Dim Xml端末Level As Integer
            Dim Xml担当Level As Integer
            Dim XmlメンテMode As Integer
            Dim Xml実行チェック As Boolean
            Dim XmlSuperPassWord As Integer
            Dim XmlPrintNo As Integer
            Dim Xml検索 As Integer
            Dim Xml処理店舗 As Integer
            Dim Xml週開始曜日 As Integer
            Dim Xmlプリンター As String
            Dim Xml合計検証 As Integer
            Dim Xml複数実行 As Integer
            Dim Xml履歴実行 As Integer
            Dim XmlMATE As Integer
            Dim Xml発仕分配 As Integer
            Dim Xml伝票変更Pass As Integer
            Dim Xml伝票削除Pass As Integer
            Dim Xml下代表示 As Integer
        End Structure

        ''' <summary>
        ''' Must be set before pfc共通開始, which builds the settings file path from it.
        ''' </summary>
        Public mstrPATH As String                   'プログラム開始ディレクトリー
        Public Xml初期設定 As XmlIniData
        Public mcnnMate As MySqlConnection
        ''' <summary>
        ''' Set True when no user can answer a dialog; psbSQLエラー still writes the log line either
        ''' way.
        ''' </summary>
        Public mblnMsgBox禁止 As Boolean = False
        ''' <summary>
        ''' Both are filled only by pfcGetSysdate and stay 0 until it has succeeded once.
        ''' </summary>
        Public mintSYSDATE As Integer               'サーバー日付 yyyyMMdd
        Public mintSYSDATE_Time As Integer          'サーバー時刻 HHmmss

        '------------------------------------------------------------------------------
        ' 機能      : 初期設定.xml を読込む
        ' 返り値    : True:成功 False:ファイルなし・読込み失敗
        '------------------------------------------------------------------------------
        Public Function pfc共通開始(ByVal blnLog As Boolean) As Boolean
            Dim strXmlfileName As String = mstrPATH & "\INI\初期設定.xml"

            Try                 'ファイルなしも読込み失敗も False
                ' The reader decodes as Shift_JIS, so the file has to be saved in that encoding
                ' for Japanese element values to read correctly.
                Using sr As New System.IO.StreamReader(strXmlfileName, System.Text.Encoding.GetEncoding("Shift_JIS"))
                    Xml初期設定 = DirectCast(New System.Xml.Serialization.XmlSerializer(GetType(XmlIniData)).Deserialize(sr), XmlIniData)
                End Using
            Catch ex As Exception
                ' On failure Xml初期設定 keeps its previous contents and the log path is not set.
                Return False
            End Try
            If blnLog Then
                gstrIniLOG_PATH = Xml初期設定.XmlLOG_PATH  '以降のエラーをログに出力する
            End If
            Return True
        End Function

        Public Function pfcDBOpen() As Boolean
            Try
                ' The connection string comes from the settings, so pfc共通開始 has to succeed before
                ' this.
                mcnnMate = New MySqlConnection(Xml初期設定.Xmlオラクル)
                mcnnMate.Open()
                Return True
            Catch ex As Exception
                Write_Log("pfcDBOpen", "■DB Open Failure " & ex.Message)
                Return False
            End Try
        End Function

        Public Sub pfcGetSysdate()
            ' Runs through pfcSelect, so a failure is logged, may show a dialog, and leaves both
            ' fields unchanged.
            Dim dtb As DataTable = pfcSelect(mcnnMate, "SELECT CURRENT_TIMESTAMP AS SYSDT FROM DUAL")
            If dtb IsNot Nothing AndAlso dtb.Rows.Count > 0 Then
                Dim datSys As Date = dtb.Rows(0)("SYSDT")
                ' Format gives a String that is converted to Integer on assignment: 2026-12-01
                ' 09:05:07 gives 20261201 and 90507, the time losing its leading zero.
                mintSYSDATE = Format(datSys, "yyyyMMdd")
                mintSYSDATE_Time = Format(datSys, "HHmmss")
            End If
        End Sub

        Public Sub psb共通終了()
            ' The Nothing check lets this run even when pfcDBOpen was never called.
            If mcnnMate IsNot Nothing Then
                mcnnMate.Close()
            End If
        End Sub

        '------------------------------------------------------------------------------
        ' 機能      : SELECT を実行する。値はパラメータ @p0, @p1 ... で渡す
        ' 返り値    : 結果の DataTable (エラー時は Nothing)
        '------------------------------------------------------------------------------
        Public Function pfcSelect(ByVal cnn As MySqlConnection, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As DataTable
            ' Created before the Try so that a query with no rows returns an empty table, while an
            ' error returns Nothing; callers tell the two apart this way.
            Dim dtb As New DataTable
            Try
                ' Using disposes the command and the adapter but not the connection, which stays
                ' with the caller.
                Using cmd As MySqlCommand = pfcCommand(cnn, strSQL, objValues), adp As New MySqlDataAdapter(cmd)
                    adp.Fill(dtb)
                End Using
                Return dtb
            Catch ex As Exception
                psbSQLエラー(strSQL, ex)
                Return Nothing
            End Try
        End Function

        '------------------------------------------------------------------------------
        ' 機能      : INSERT / UPDATE を実行する
        ' 返り値    : 対象件数 (エラー時は -1)
        '------------------------------------------------------------------------------
        Public Function pfcExecute(ByVal cnn As MySqlConnection, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As Integer
            Try
                Using cmd As MySqlCommand = pfcCommand(cnn, strSQL, objValues)
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                psbSQLエラー(strSQL, ex)
                ' -1 marks an error, distinct from 0 affected rows; ClsLASTSIIRE inserts only on
                ' 0.
                Return -1
            End Try
        End Function

        Private Function pfcCommand(ByVal cnn As MySqlConnection, ByVal strSQL As String, ByVal objValues() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(strSQL, cnn)
            ' The nth value after the SQL becomes @p(n-1): the first is @p0, the third @p2. With
            ' no values, no parameters are added.
            For intCnt As Integer = 0 To objValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & intCnt, objValues(intCnt))
            Next
            Return cmd
        End Function

        Private Sub psbSQLエラー(ByVal strSQL As String, ByVal ex As Exception)
            ' The log keeps the SQL text but not the parameter values.
            Write_Log("SQL", "■SQL Failure " & ex.Message & "  SQL = " & strSQL)
            ' The dialog is modal, so processing waits until the user closes it.
            If mblnMsgBox禁止 = False Then
                MessageBox.Show(ex.Message, "SQLエラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Sub
    End Class
End Namespace
