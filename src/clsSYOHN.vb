Imports MySqlConnector
Imports System.Reflection

Namespace clsSYOHN
    ''' <summary>
    ''' 商品マスター (SYOHN) と商品変更履歴 (SYOHNPR)。
    ''' 列名は項目名から型の接頭辞 (mint, mlng, mdec, mstr) を除いたもの
    ''' </summary>
    Public Class mclsSYOHN
        Structure SYOHN_Data
            Dim mintKAISYA As Integer
            Dim mintTENPO As Integer
            Dim mlngCD As Long
            Dim mlngSCD As Long
            Dim mstrNM As String
            Dim mstrKIKAKU As String
            Dim mintBUMON As Integer
            Dim mintCLASS As Integer
            Dim mintREPOT As Integer
            Dim mstrHINBAN As String
            Dim mstrCOLOR As String
            Dim mstrSSIZE As String
            Dim mintURITAX As Integer
            Dim mintSIRTAX As Integer
            Dim mintITAK As Integer
            Dim mintSETKUB As Integer
            Dim mintNKUBN1 As Integer
            Dim mintNKUBN2 As Integer
            Dim mintPBAISU As Integer
            Dim mintMIX As Integer
            Dim mintTANABAN As Integer
            Dim mlngTANTO As Long
            Dim mintSYUKYU As Integer
            Dim mdecDOSUU As Decimal
            Dim mdecYOURYOU As Decimal
            Dim mdecIRISUU As Decimal
            Dim mintTANI As Integer
            Dim mdecTEIKA As Decimal
            Dim mdecIDKIN As Decimal
            Dim mdecUKINS As Decimal
            Dim mdecUKIN As Decimal
            Dim mdecDKINS As Decimal
            Dim mdecDKIN As Decimal
            Dim mdecTUKINS As Decimal
            Dim mdecTUKIN As Decimal
            Dim mdecTDKINS As Decimal
            Dim mdecTDKIN As Decimal
            Dim mintSIIRE1 As Integer
            Dim mdecUKINS1 As Decimal
            Dim mdecUKIN1 As Decimal
            Dim mdecDKINS1 As Decimal
            Dim mdecDKIN1 As Decimal
            Dim mintSIIRE2 As Integer
            Dim mdecUKINS2 As Decimal
            Dim mdecUKIN2 As Decimal
            Dim mdecDKINS2 As Decimal
            Dim mdecDKIN2 As Decimal
            Dim mdecKUKIN1 As Decimal
            Dim mdecKUKIN2 As Decimal
            Dim mdecKUKIN3 As Decimal
            Dim mintUDATE As Integer
            Dim mintSETDATE As Integer
            Dim mintHENDATE As Integer
            Dim mintDELDATE As Integer
            Dim mintKOSDATE As Integer
            Dim mintKOSTIME As Integer
            Dim mintTNMTNO As Integer
            Dim mstrPGMID As String
            Dim mintSSDATE As Integer
            Dim mintESDATE As Integer
            Dim mintCOLONO As Integer
            Dim mintSIZENO As Integer
            Dim mintKISETU As Integer
            Dim mintGENKA As Integer
            Dim mintPRES As Integer
            Dim mintKIKAKCD1 As Integer
            Dim mintKIKAKCD2 As Integer
            Dim mintKIKAKCD3 As Integer
            Dim mintKIKAKCD4 As Integer
            Dim mintKIKAKCD5 As Integer
            Dim mintKIKAKCD6 As Integer
            Dim mintHINKUBN1 As Integer
            Dim mintHINKUBN2 As Integer
            Dim mdecZKOSU As Decimal
            Dim mdecZDKEI As Decimal
            Dim mdecZUKEI As Decimal
            Dim mstrOPEN1 As String
            Dim mintKINKYU As Integer
            Dim mintKDATE As Integer
            Dim mintTAXNO_D As Integer
            Dim mintTAXNO As Integer
            Dim mintTAXNO2 As Integer
            Dim mdecUKINS_K2 As Decimal
            Dim mdecUKIN_K2 As Decimal
        End Structure

        Public mcnnMate As MySqlConnection
        Public mobjcommDB As clsCommDB.mclsCommDB
        Public mudtSYOHN() As SYOHN_Data
        ''' <summary>
        ''' 143 flags, indices 0 to 142, indexed by item number. fnc商品_変更 reads only the numbers
        ''' listed in mdic有効列, so other flags have no effect.
        ''' </summary>
        Public mbln有効(142) As Boolean                '変更する項目 (項目番号)
        ''' <summary>
        ''' Written to SYOHNPR.MODE, together with the next two fields, on each successful write.
        ''' </summary>
        Public mintSyohnPR_Mode As Integer              '0:MATE_UTL,1:RECALCPR ,2:印刷ONLY
        Public mintSyohnPR_TNMTNO As Integer
        Public mstrSyohnPR_PGMID As String
        Public mintSyohnTenpoLock As Integer            '1:店舗 0 の商品マスター

        '項目番号と列名
        Private Shared ReadOnly mdic有効列 As New Dictionary(Of Integer, String) From {
            {5, "BUMON"}, {8, "URITAX"}, {10, "SIRTAX"}, {15, "NM"}, {33, "TAXNO"}, {34, "TAXNO2"}, {35, "UKIN"}, {36, "UKINS"},
            {138, "TAXNO_D"}, {139, "DKINS"}, {140, "DKIN"}, {141, "UKIN_K2"}, {142, "UKINS_K2"}}
        '更新で常に書く列
        Private Shared ReadOnly mstr常時列() As String = {"HENDATE", "DELDATE", "KOSDATE", "KOSTIME", "TNMTNO", "PGMID"}

        Public Sub sub商品_Clear_All()
            ' Leaves one default element; the caller sets its key or all its fields before reading
            ' or writing.
            ReDim mudtSYOHN(0)
        End Sub

        '列名と項目
        Private Shared Function fnc項目(ByVal strColumn As String) As FieldInfo
            ' Matches a column to the field whose name, minus its first four characters, equals
            ' it; for example UKINS_K2 finds mdecUKINS_K2. First throws if no field matches, so
            ' every column name passed in must have a field.
            Return GetType(SYOHN_Data).GetFields().First(Function(fi) fi.Name.Substring(4) = strColumn)
        End Function

        '会社・店舗・コードで読込む。有れば要素 0 に設定する
        Public Function fnc商品_get() As Boolean
            ' With several rows for the key, ORDER BY SCD makes the row with the lowest SCD the
            ' one copied.
            Dim dtb As DataTable = mobjcommDB.pfcSelect(mcnnMate, "SELECT * FROM SYOHN WHERE KAISYA = @p0 AND TENPO = @p1 AND CD = @p2 ORDER BY SCD",
                                                         mudtSYOHN(0).mintKAISYA, mudtSYOHN(0).mintTENPO, mudtSYOHN(0).mlngCD)
            If dtb Is Nothing OrElse dtb.Rows.Count = 0 Then
                Return False
            End If
            ' The struct is boxed so that FieldInfo.SetValue changes this one object; setting a
            ' field on the unboxed struct would change only a temporary copy. The boxed copy is
            ' stored back afterwards.
            Dim objRow As Object = mudtSYOHN(0)
            For Each fi As FieldInfo In GetType(SYOHN_Data).GetFields()
                ' Each field needs a column of the same stripped name in the result, or the
                ' DataRow indexer throws.
                Dim objValue As Object = dtb.Rows(0)(fi.Name.Substring(4))
                ' A NULL column leaves the field with whatever element 0 held before, including
                ' the key the caller set.
                If Not IsDBNull(objValue) Then
                    ' ChangeType converts the database value to the field's type, such as a
                    ' DECIMAL column into Decimal.
                    fi.SetValue(objRow, Convert.ChangeType(objValue, fi.FieldType))
                End If
            Next
            mudtSYOHN(0) = objRow
            Return True
        End Function

        '要素 0 の全項目を追加する
        Public Function fnc商品_新規() As Boolean
            Dim lstColumn As New List(Of String)
            ' Column names and their parameter numbers come from this one list, and fnc商品_書込み
            ' reads the values through the same list. The field order therefore only needs to
            ' agree with itself.
            For Each fi As FieldInfo In GetType(SYOHN_Data).GetFields()
                lstColumn.Add(fi.Name.Substring(4))
            Next
            ' For three columns this builds VALUES (@p0, @p1, @p2); every field of element 0 is
            ' written.
            Return fnc商品_書込み("INSERT INTO SYOHN (" & String.Join(", ", lstColumn) & ") VALUES (" &
                              String.Join(", ", lstColumn.Select(Function(s, i) "@p" & i)) & ")", lstColumn)
        End Function

        '要素 0 のキーの行の、有効な項目と更新情報を変更する
        Public Function fnc商品_変更() As Boolean
            Dim lstColumn As New List(Of String)
            For Each intNo As Integer In mdic有効列.Keys
                ' Unflagged items keep their stored values in the database.
                If mbln有効(intNo) Then
                    lstColumn.Add(mdic有効列(intNo))
                End If
            Next
            lstColumn.AddRange(mstr常時列)
            Dim strSet As String = String.Join(", ", lstColumn.Select(Function(s, i) s & " = @p" & i))
            ' The key placeholders are numbered after the SET ones. With items 15 and 35 flagged,
            ' NM and UKIN plus the six always-written columns take @p0 to @p7, and the key takes
            ' @p8 to @p11.
            Dim intKey As Integer = lstColumn.Count
            ' Appended after the SET columns so that their values follow in the same order as the
            ' placeholders.
            lstColumn.AddRange({"KAISYA", "TENPO", "CD", "SCD"})
            Return fnc商品_書込み("UPDATE SYOHN SET " & strSet & " WHERE KAISYA = @p" & intKey & " AND TENPO = @p" & intKey + 1 &
                              " AND CD = @p" & intKey + 2 & " AND SCD = @p" & intKey + 3, lstColumn)
        End Function

        '要素 0 の列の値で SQL を実行し、変更履歴を書く
        Private Function fnc商品_書込み(ByVal strSQL As String, ByVal lstColumn As List(Of String)) As Boolean
            Dim objRow As Object = mudtSYOHN(0)
            ' Each value is read from a boxed copy of element 0 by column name, in list order, so
            ' value n fills @pn.
            Dim objValues() As Object = lstColumn.Select(Function(s) fnc項目(s).GetValue(objRow)).ToArray()
            ' Both 0 rows, as for an update whose key matches nothing, and -1 for an error return
            ' False with no history row.
            If mobjcommDB.pfcExecute(mcnnMate, strSQL, objValues) <= 0 Then
                Return False
            End If
            With mudtSYOHN(0)
                ' The history insert's count is not checked, so the True returned depends on the
                ' main statement alone. PRDATE and PRTIME come from the local clock, not
                ' mintSYSDATE, so 09:05:07 gives PRTIME 90507.
                mobjcommDB.pfcExecute(mcnnMate, "INSERT INTO SYOHNPR (KAISYA, TENPO, CD, MODE, TNMTNO, PGMID, PRDATE, PRTIME) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                                      .mintKAISYA, .mintTENPO, .mlngCD, mintSyohnPR_Mode, mintSyohnPR_TNMTNO, mstrSyohnPR_PGMID,
                                      CInt(Format(Now, "yyyyMMdd")), CInt(Format(Now, "HHmmss")))
            End With
            Return True
        End Function
    End Class
End Namespace
