' Converts wall records from an XML file into fixed-size binary records in the work file.
' swall_200 walks the XML, and at each Record element it clears the arrays with swall_init. It
' then lets swall_201 read that record's elements into datf, dati and title, and has swall_170
' write the result into slot cnt of FilWrk. ext_def must run first, because it fills the shared
' bar tables and sets datsize, which swall_170 uses as the slot stride. kei_mat is computed once
' per run and written unchanged with every record.
Imports System.Xml
Imports System.Math
Public Class CSwall
    ''' <summary>
    ''' Dn and Rn are upper bounds, so datf holds 13 Singles and resf holds 22, and swall_170 writes
    ''' every one of them.
    ''' </summary>
    Const Dn As Integer = 12
    Const Rn As Integer = 21
    Const DATA_BYTE_OLD As Integer = 215
    ''' <summary>
    ''' The numeric fields swall_170 writes take 194 bytes of each 245-byte slot: 13 plus 22 Singles
    ''' and 27 Shorts.
    ''' </summary>
    Const DATA_BYTE As Integer = 245
    ''' <summary>
    ''' Returns the number of records written. A record counts only when swall_201 reaches its
    ''' closing Record tag, so an unfinished record neither uses a slot nor advances cnt. Any
    ''' exception, including an XmlException rethrown by swall_201 or an overflow while writing,
    ''' resets the count to 0 and closes file number 1 in case swall_170 left it open.
    ''' </summary>
    Public Function swall_200() As Integer
        Dim datf(Dn) As Single
        ' dati has 17 entries, 0 to 16, and swall_170 packs entries 15 and 16 into one Short.
        Dim dati(16) As Integer
        Dim kei_mat(10) As Integer
        Dim resf(Rn) As Single
        Dim title As String
        Dim reader As XmlTextReader
        Dim cnt As Integer
        cnt = 0
        reader = New XmlTextReader(XmlFileName)
        Call ext_def()
        Call get_kei_mat(kei_mat)
        Try
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        ' The same arrays are reused for every record, so they must be reset
                        ' before each parse, or a field this record omits would keep the previous
                        ' record's value.
                        Call swall_init(datf, dati, resf, title, kei_mat)
                        If swall_201(datf, dati, resf, title, kei_mat, reader) > 0 Then
                            cnt = cnt + 1
                            ' cnt is incremented before the write, so the first record goes to
                            ' slot 1.
                            Call swall_170(datf, dati, resf, title, kei_mat, cnt, 1)
                        End If
                    End If
                End If
            End While
        Catch
            cnt = 0
            FileClose(1)
        End Try
        reader.Close()
        swall_200 = cnt
    End Function

    ''' <summary>
    ''' Reads up to the end of the current Record. Text goes by the name of the latest start
    ''' element. column and hoop_dir tell which column or bar direction it belongs to, and B, D,
    ''' HOOP or 配筋 text outside such a scope is ignored.
    ''' </summary>
    Private Function swall_201( _
        ByRef datf() As Single, _
        ByRef dati() As Integer, _
        ByRef resf() As Single, _
        ByRef title As String, _
        ByRef kei_mat() As Integer, _
        ByRef reader As XmlTextReader _
    ) As Integer
        Dim readerData As String
        Dim readerNode As String
        ' column and hoop_dir are -1 outside their elements. The matching end tag resets them, so
        ' text is attributed only while the reader is inside that element.
        Dim column As Integer = -1
        Dim hoop_dir As Integer = -1
        Dim bar_dir As String()
        Dim dummy As Integer
        ' bar_dir holds the three direction element names, so the start and end handlers compare
        ' against the same strings.
        ReDim bar_dir(2)
        Try
            bar_dir(0) = "縦筋"
            bar_dir(1) = "横筋"
            bar_dir(2) = "斜め筋"

            Do While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    '要素
                    readerNode = reader.Name
                    Select Case readerNode
                        Case "左の柱"
                            column = 0
                        Case "右の柱"
                            column = 1
                        Case "Q2"
                            dati(14) = GetIntAttr(reader, "隣接耐震壁")
                        Case "Qa"
                            dati(16) = GetIntAttr(reader, "Method")
                        Case bar_dir(0)
                            hoop_dir = 0
                        Case bar_dir(1)
                            hoop_dir = 1
                        Case bar_dir(2)
                            hoop_dir = 2
                    End Select
                ElseIf reader.NodeType = XmlNodeType.Text Then
                    '要素のデータ
                    readerData = reader.Value
                    ' readerNode still holds the latest start element name, and that name decides
                    ' which field the text fills.
                    Select Case readerNode
                        Case "Name"
                            title = readerData
                        Case "t"
                            datf(0) = str_to_float(readerData)
                        Case "L"
                            datf(1) = str_to_float(readerData)
                        Case "H"
                            datf(2) = str_to_float(readerData)
                        Case "Hd"
                            datf(3) = str_to_float(readerData)
                        Case "開口L"
                            datf(4) = str_to_float(readerData)
                        Case "開口H"
                            datf(5) = str_to_float(readerData)
                        Case "QE"
                            datf(10) = str_to_float(readerData)
                        Case "割増率"
                            datf(11) = str_to_float(readerData)
                        Case "壁筋"
                            ' Only the second and third outputs are kept, in dati(0) and dati(1);
                            ' the first goes to dummy.
                            Call get_bar_data2(readerData, kei, 9, dummy, dati(0), dati(1))
                        Case "B"
                            '柱幅
                            If column <> -1 Then datf(6 + 2 * column) = str_to_float(readerData)
                        Case "D"
                            '柱せい
                            If column <> -1 Then datf(7 + 2 * column) = str_to_float(readerData)
                        Case "HOOP"
                            '柱帯筋
                            If column <> -1 Then
                                ' The left column hoop fills dati(8) to dati(10) and the right
                                ' column fills dati(11) to dati(13), three entries apart.
                                Call get_bar_data2(readerData, bar_d_c, 11, dati(8 + 3 * column), dati(9 + 3 * column), dati(10 + 3 * column))
                            End If
                        Case "配筋"
                            If hoop_dir <> -1 Then
                                ' Direction 0 fills dati(2) and dati(3), 1 fills dati(4) and
                                ' dati(5), and 2 fills dati(6) and dati(7); the middle output is
                                ' discarded.
                                Call get_bar_data1(readerData, bar_d_c, 11, dati(2 + 2 * hoop_dir), dummy, dati(3 + 2 * hoop_dir))
                            End If
                        Case "コンクリート材料"
                            ' Fills dati(15) and datf(12); swall_170 later packs dati(15) together
                            ' with dati(16).
                            Call get_concrete_data(readerData, dati(15), datf(12))
                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    '終了要素
                    If reader.Name = "左の柱" Or reader.Name = "右の柱" Then
                        column = -1
                    ElseIf reader.Name = bar_dir(0) Or reader.Name = bar_dir(1) Or reader.Name = bar_dir(2) Then
                        hoop_dir = -1
                    ElseIf reader.Name = "Record" Then
                        ' Returning on the closing Record tag leaves the reader just past this
                        ' record, so swall_200 continues with the next one.
                        Return 1
                    End If
                End If
            Loop
        Catch ex As XmlException
            ' Malformed XML is passed up to swall_200, which then ends the whole run with a count
            ' of 0.
            Throw
        Catch
            ' Any other failure while parsing returns 0, and the record is not written.
            Return 0
        End Try
        ' Reached only when the document ends before the closing Record tag, so the unfinished
        ' record is dropped.
        Return 0
    End Function

    ''' <summary>
    ''' Fills the shared lookup tables and resets the shared counters. swall_200 calls it at the
    ''' start of each run, before any record is written.
    ''' </summary>
    Private Sub ext_def()
        bar_m_c(0) = "SD295"
        bar_m_c(1) = "SD345"
        bar_m_c(2) = "SD390"
        bar_d_c(0) = "D10"
        bar_d_c(1) = "D13"
        bar_d_c(2) = "D16"
        bar_d_c(3) = "D19"
        bar_d_c(4) = "D22"
        bar_d_c(5) = "D25"
        bar_d_c(6) = "D29"
        bar_d_c(7) = "D32"
        bar_d_c(8) = "D35"
        bar_d_c(9) = "D38"
        bar_d_c(10) = "D41"
        ' bar_at uses the same indices, 0 to 10, as bar_d_c.
        bar_at(0) = 0.71
        bar_at(1) = 1.27
        bar_at(2) = 1.99
        bar_at(3) = 2.87
        bar_at(4) = 3.87
        bar_at(5) = 5.07
        bar_at(6) = 6.42
        bar_at(7) = 7.94
        bar_at(8) = 9.57
        bar_at(9) = 11.4
        bar_at(10) = 13.4
        kei(0) = "   D10"
        kei(1) = "D10D13"
        kei(2) = "   D13"
        kei(3) = "D13D16"
        kei(4) = "   D16"
        kei(5) = "D16D19"
        kei(6) = "   D19"
        kei(7) = "   D22"
        kei(8) = "   D25"
        con_use = 21
        con_g = 24
        con_mat = 0
        counter = 0
        current = 0
        mode = 0
        t_count = 0
        ' datsize sets the slot stride that swall_170 uses.
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD
    End Sub
    ''' <summary>
    ''' Writes one record. title_fil gets the slot start (n - 1) * datsize + 1, for example 491 for
    ''' n = 3. The Singles and Shorts then follow in a fixed order that any reader of FilWrk must
    ''' match. The file is opened and closed for each record.
    ''' </summary>
    Private Function swall_170( _
      ByVal datf() As Single, _
      ByVal dati() As Integer, _
      ByVal resf() As Single, _
      ByVal title As String, _
      ByVal kei_mat() As Integer, _
      ByVal n As Integer, _
      Optional ByVal flag As Integer = 0 _
        ) As Integer
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
        title_fil(title, 0, (n - 1) * datsize + 1)
        Dim i As Integer
        For i = 0 To Dn
            FilePut(1, datf(i))
        Next
        For i = 0 To Rn
            FilePut(1, resf(i))
        Next
        For i = 0 To 14
            Dim ipt As Short
            ' Assigning an Integer to a Short narrows it; a value outside the Short range raises
            ' OverflowException, which ends the run in swall_200.
            ipt = dati(i)
            FilePut(1, ipt)
        Next
        Dim ipt2 As Short
        ' Packs two codes into one Short. For example, dati(15) = 3 and dati(16) = 1 give 13, and
        ' the two can be told apart only while dati(15) stays between 0 and 9.
        ipt2 = dati(15) + 10 * dati(16)
        FilePut(1, ipt2)
        For i = 0 To 10
            Dim ipt As Short
            ipt = kei_mat(i)
            FilePut(1, ipt)
        Next
        FileClose(1)
        Return 1
    End Function
    ''' <summary>
    ''' Sets the defaults that remain for any field a record leaves out.
    ''' </summary>
    Private Sub swall_init( _
   ByRef datf() As Single, _
   ByRef dati() As Integer, _
   ByRef resf() As Single, _
   ByRef title As String, _
   ByRef kei_mat() As Integer _
    )
        Dim ndx As Integer
        For ndx = 0 To Dn
            datf(ndx) = 0.0
        Next
        ' 割増率 defaults to 1.5, and the concrete value datf(12) defaults to 21, the same value
        ' ext_def gives con_use.
        datf(11) = 1.5
        datf(12) = 21
        For ndx = 0 To 16
            ' Defaults follow the bar groups. Each of the pairs 2/3, 4/5 and 6/7 starts at 2 and
            ' 1, each column hoop triple starts at 2, 1 and 100, and dati(1) starts at 200.
            Select Case ndx
              Case 1
                dati(ndx) = 200
              Case 2, 4, 6, 8, 11
                dati(ndx) = 2
              Case 3, 5, 7, 9, 12
                dati(ndx) = 1
              Case 10, 13
                dati(ndx) = 100
              Case Else
                dati(ndx) = 0
            End Select
        Next
        For ndx = 0 To Rn
            resf(ndx) = 0.0
        Next
        title = ""
    End Sub
End Class
