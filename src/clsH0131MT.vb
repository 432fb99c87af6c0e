Imports System.Windows.Forms

Public Class clsH0131MT
#Region "【ＸＭＬファイル存取】"

    ''KHShunxml.XML 可変データ
    Structure H0131MT_Xml
        Dim XmlLastDelDate As String        ' 2006/12/11 Add 最終削除年月日
    End Structure
    Public mudtH0131MT_XmlIni As H0131MT_Xml

    ''KHShunxml.XML 可変データ
    Structure XmlData
        Dim XmlRadioHandy As String     ''Xml 無線.or. ハンディー
        Dim XmlPos As String            ''Xml PosNo
        Dim XmlFtpRoot As String        ''Xml FTP親ディレクトリ
        Dim XmlKaisya As String         ''Xml 会社コード
        Dim XmlShow As String           ''Xml 表示
        Dim XmlTenpoTitle As String     ''Xml 店舗コードTitle 

    End Structure
    Public mudtH0103MT_XmlIni As XmlData

    Dim strH0131MTXml初期設定_File As String
    ''' <summary>
    ''' Both files are read and written as Shift_JIS; saving in another encoding would garble the
    ''' Japanese text on the next read.
    ''' </summary>
    Dim Shift_JIS As System.Text.Encoding = System.Text.Encoding.GetEncoding("Shift_JIS")  'Shift_JIS
    ''' <summary>
    ''' Stays at its default, with every field Nothing, until a read succeeds.
    ''' </summary>
    Public H0131MTXml初期設定 As H0131MT_Xml = Nothing
    ''' <summary>
    ''' The serializer maps each public field of the structure to an element of the same name, so
    ''' renaming a field makes existing files load that field as Nothing.
    ''' </summary>
    Dim H0131MTserializer As New System.Xml.Serialization.XmlSerializer(GetType(H0131MT_Xml))  'XmlSerializerオブジェクト作成

    Sub subH0131MTXML初期設定_WRITE()
        Dim sw As System.IO.StreamWriter
        Dim strXmlfileName As String

        ' StartupPath is the executable's folder, so the INI folder must sit beside it whatever
        ' the working directory is.
        strXmlfileName = System.Windows.Forms.Application.StartupPath & "\INI\H0131MT_レストラン商品ジャーナル取込.xml"


        '書き込むファイルが既に存在している場合は、上書きする
        sw = New System.IO.StreamWriter(strXmlfileName, False, Shift_JIS)
        H0131MTserializer.Serialize(sw, H0131MTXml初期設定)

        'ファイルを閉じる
        sw.Close()
    End Sub

    '************************************************************************************************
    '*     関数名  : FncH0131MTXML初期設定_READ
    '*
    '*     機能    : H0131MTクラス : Xml 設定データを読込む
    '*
    '*     返り値  : True  : 成功
    '*               False : 失敗
    '*     備考    : 全ての取得項目を返します。必要な項目をキャストで取得して下さい。
    '*
    '************************************************************************************************
    Public Function FncH0131MTXML初期設定_READ() As Boolean
        ' Returns only True: a missing or unreadable file ends the whole process with End, so
        ' callers never get False.
        Dim sr As System.IO.StreamReader
        Dim strXmlfileName As String
        Dim strErrMsg As String = ""

        'XMLファイル名
        FncH0131MTXML初期設定_READ = True

        strXmlfileName = System.Windows.Forms.Application.StartupPath & "\INI\H0131MT_レストラン商品ジャーナル取込.xml"

        If System.IO.File.Exists(strXmlfileName) Then

            '読み込むファイルが既に存在している場合は、Xml データの内容読み込む
            sr = New System.IO.StreamReader(strXmlfileName, Shift_JIS)
            'Xmlから読み込み、逆シリアル化する
            Try
                ' The root element must be H0131MT_Xml; any other root or malformed XML throws and
                ' lands in the Catch below.
                H0131MTXml初期設定 = DirectCast(H0131MTserializer.Deserialize(sr), H0131MT_Xml)
                '閉じる
                sr.Close()

            Catch ex As Exception
                '閉じる
                sr.Close()

                ' After the message box and the log entry, End stops the process at once; no code
                ' after this call runs.
                strErrMsg = "設定ファイル(H0131MT_レストラン商品ジャーナル取込.Xml)の取得に失敗しました。" & vbCrLf _
                       & "        集配信 の起動を中止します。"
                MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Call Write_Log("FncH0131MTXML初期設定_READ", "■ReadMyXml Failure   :" & strErrMsg)

                End

            End Try
        Else
            strErrMsg = "設定ファイル(H0131MT_レストラン商品ジャーナル取込.Xml)の取得に失敗しました。" & vbCrLf _
                        & "        集配信 の起動を中止します。"
            MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Call Write_Log("FncH0131MTXML初期設定_READ", "■ReadMyXml Failure   :" & strErrMsg)
            End

        End If
    End Function
#End Region

#Region "【集配信ＸＭＬファイル存取】"

    ''KHShunxml.XML 可変データ
    Dim strH0103MTXml初期設定_File As String
    Public H0103MTXml初期設定 As XmlData = Nothing
    Dim H0103MTserializer As New System.Xml.Serialization.XmlSerializer(GetType(XmlData))  'XmlSerializerオブジェクト作成

    '************************************************************************************************
    '*     関数名  : FncH0103MTXML初期設定_READ
    '*
    '*     機能    : H0103MTクラス : Xml 設定データを読込む
    '*
    '*     返り値  : True  : 成功
    '*               False : 失敗
    '*     備考    : 全ての取得項目を返します。必要な項目をキャストで取得して下さい。
    '*
    '************************************************************************************************
    Public Function FncH0103MTXML初期設定_READ() As Boolean
        ' Returns only True, as above; any failure ends the process instead of returning False.
        Dim sr As System.IO.StreamReader
        Dim strXmlfileName As String
        Dim strErrMsg As String = ""

        'XMLファイル名
        FncH0103MTXML初期設定_READ = True

        strXmlfileName = System.Windows.Forms.Application.StartupPath & "\INI\H0103MT_集配信.xml"

        If System.IO.File.Exists(strXmlfileName) Then

            '読み込むファイルが既に存在している場合は、Xml データの内容読み込む
            sr = New System.IO.StreamReader(strXmlfileName, Shift_JIS)

            'Xmlから読み込み、逆シリアル化する
            Try
                ' The root element must be XmlData; otherwise Deserialize throws and startup
                ' stops.
                H0103MTXml初期設定 = DirectCast(H0103MTserializer.Deserialize(sr), XmlData)
                '閉じる
                sr.Close()

            Catch ex As Exception
                '閉じる
                sr.Close()

                strErrMsg = "設定ファイル(H0103MT_集配信.xml)の取得に失敗しました。" & vbCrLf _
                       & "        集配信 の起動を中止します。"
                MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Call Write_Log("FncH0103MTXML初期設定_READ", "■ReadMyXml Failure   :" & strErrMsg)

                End

            End Try
        Else
            strErrMsg = "設定ファイル(H0103MT_集配信.xml)の取得に失敗しました。" & vbCrLf _
                        & "        集配信 の起動を中止します。"
            MessageBox.Show(strErrMsg, "確認", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Call Write_Log("FncH0103MTXML初期設定_READ", "■ReadMyXml Failure   :" & strErrMsg)
            End

        End If
    End Function
#End Region
End Class
