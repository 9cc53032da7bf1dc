' Converts each Record element of the XML file named by XmlFileName into a fixed-size binary
' record in FilWrk. ext_def first resets shared state and sets datsize. Then, for each Record,
' col_init resets the working arrays, col_201 fills them up to the matching end tag, and col_170
' writes them at the slot of the running record number. The arrays are reused from record to
' record, so the reset before each parse keeps one record's values out of the next.
Imports System
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic

Public Class CCol

    ''' <summary>
    ''' Dn and Sn are the per-axis strides. In datf the X block starts at 0 and the Y block at Dn;
    ''' in dati they start at 0 and Sn. Dnmax, Snmax and Rnmax are the top indices of datf, dati and
    ''' resf.
    ''' </summary>
    Private Const Dn As Integer = 14
    Private Const Sn As Integer = 6
    Private Const Rn As Integer = 16
    Private Const Dnmax As Integer = 47
    Private Const Snmax As Integer = 21
    Private Const Rnmax As Integer = 41

    Private Const DATA_BYTE_OLD As Integer = 447
    Private Const DATA_BYTE As Integer = 477
    Private Const UNT1 As Single = 0.001!
    Private Const UNT2 As Single = 0.00001!

    ''' <summary>
    ''' Returns the number of records written, or 0 when any exception escapes the loop, including
    ''' XML errors passed on by col_201. Records written before the failure remain in the file.
    ''' </summary>
    Public Function col_200() As Integer

        Dim datf(Dnmax) As Single
        Dim dati(Snmax) As Integer
        Dim resf(Rnmax) As Single
        Dim title As String
        Dim kei_mat() As Integer
        Dim counter As Integer
        Dim ud(2) As Integer
        Dim reader As Xml.XmlTextReader

        ReDim kei_mat(10)

        counter = 0

        reader = New Xml.XmlTextReader(XmlFileName)
        reader.XmlResolver = Nothing

        ' Must run before the first col_170 call, which places each record with the datsize set
        ' here.
        Call ext_def()

        ' Filled once and shared by every record. col_init does not reset it, so all records carry
        ' the same 11 values.
        Call get_kei_mat(kei_mat)

        Try

            While reader.Read
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    If reader.Name = "Record" Then

                        Call col_init(datf, dati, resf, ud, title, kei_mat)

                        ' A record is written only when col_201 reached its closing Record tag,
                        ' and counter doubles as the record number, so skipped records leave no gap
                        ' in the file.
                        If col_201(datf, dati, resf, ud, title, kei_mat, reader) > 0 Then
                            counter += 1
                            col_170(datf, dati, resf, ud, title, kei_mat, counter, 1)
                        End If

                    End If

                End If


            End While

        Catch

            ' A dati value outside the Short range makes col_170 throw while file number 1 is
            ' still open, and this closes it.
            counter = 0
            FileClose(1)

        End Try

        reader.Close()

        col_200 = counter

    End Function

    ''' <summary>
    ''' Returns 1 once the closing Record tag is read. Text nodes are routed by nname, the last
    ''' element name seen, which stays set across nested end tags. Place sets tpos, and axis fields
    ''' land at datf(tpos*Dn + k) or dati(tpos*Sn + k): D inside Place Name="Y" goes to datf(15).
    ''' Axis fields are dropped outside a Place named X or Y. Any non-XML exception returns 0, and
    ''' col_200 skips the record and reads on.
    ''' </summary>
    Private Function col_201(ByRef datf() As Single, ByRef dati() As Integer, _
                                        ByRef resf() As Single, ByRef ud() As Integer, _
                                        ByRef title As String, ByRef kei_mat() As Integer, _
                                        ByRef reader As Xml.XmlTextReader) As Integer

        Dim xax As String
        Dim value As String
        Dim nname As String
        Dim num As Integer
        Dim tpos As Integer = -1
        ' key_x is 1 from the X形配筋 start tag to its end tag. A self-closing X形配筋 has no end tag,
        ' so key_x stays 1 for the rest of the record.
        Dim key_x As Integer = 0

        Try

            While reader.Read
                If reader.NodeType = Xml.XmlNodeType.Element Then

                    nname = reader.Name
                    If nname = "X形配筋" Then
                        key_x = 1
                    End If
                    Select Case nname
                        Case "形状"
                            dati(15) = GetIntAttr(reader, "ID")
                        Case "短期扱い"
                            dati(19) = GetIntAttr(reader, "ID")
                        Case "フープ筋材料"
                            datf(29) = GetFloatAttr(reader, "かぶり厚")
                        Case "Place"
                            xax = GetStrAttr(reader, "Name")
                            If xax = "X" Then
                                tpos = 0
                            ElseIf xax = "Y" Then
                                tpos = 1
                            Else
                                tpos = -1
                            End If
                        Case "短期設計せん断力"
                            If tpos <> -1 Then
                                dati(tpos * Sn + 3) = GetIntAttr(reader, "Method")
                            End If
                    End Select
                ElseIf reader.NodeType = Xml.XmlNodeType.Text Then

                    value = reader.Value

                    Select Case nname
                        Case "Name"
                            title = value
                        Case "コンクリート材料"
                            Call get_concrete_data(value, dati(14), datf(28))
                        Case "B"
                            If tpos <> -1 Then datf(tpos * Dn) = _
                                str_to_float(value)
                        Case "D"
                            If tpos <> -1 Then datf(tpos * Dn + 1) = _
                                str_to_float(value)
                        Case "Lf"
                            ' Lf, ME, QE and QS sit outside the strided blocks, each as an X and Y
                            ' pair in upper datf; QE for Y is datf(33).
                            If tpos <> -1 Then datf(34 + tpos) = _
                                str_to_float(value)
                        Case "NL"
                            If tpos <> -1 Then datf(tpos * Dn + 3) = _
                                str_to_float(value)
                        Case "NE"
                            If tpos <> -1 Then datf(tpos * Dn + 4) = _
                                str_to_float(value)
                        Case "ML"
                            If tpos <> -1 Then datf(tpos * Dn + 5) = _
                                str_to_float(value)
                        Case "ME"
                            If tpos <> -1 Then datf(30 + tpos) = _
                                                str_to_float(value)
                        Case "MEd"
                            If tpos <> -1 Then datf(tpos * Dn + 6) = _
                                                str_to_float(value)
                        Case "QL"
                            If tpos <> -1 Then datf(tpos * Dn + 7) = _
                                                str_to_float(value)
                        Case "QE"
                            If tpos <> -1 Then datf(32 + tpos) = _
                                                str_to_float(value)
                        Case "主筋"
                            If tpos <> -1 Then
                                If key_x = 0 Then
                                    ' Under X形配筋 the 主筋 value goes to dati(17 + tpos) rather than
                                    ' the axis slot dati(tpos*Sn). Both branches share dati(12),
                                    ' which starts at 4. The 11 is the number of bar_d_c entries
                                    ' set by ext_def.
                                    Call get_bar_data1(value, bar_d_c, 11, _
                                                        dati(tpos * Sn), num, _
                                                        dati(12))
                                Else
                                    Call get_bar_data1(value, bar_d_c, 11, _
                                                        dati(17 + tpos), num, _
                                                        dati(12))
                                End If
                            End If
                        Case "HOOP"
                            If tpos <> -1 Then
                                ' Targets axis offsets 1 and 2 plus the shared dati(13); offset 2
                                ' starts at 100 from col_init.
                                Call get_bar_data2(value, bar_d_c, 11, _
                                                    dati(tpos * Sn + 1), _
                                                    dati(13), _
                                                    dati(tpos * Sn + 2))
                            End If
                        Case "梁My上"
                            If tpos <> -1 Then
                                datf(tpos * Dn + 9) = _
                                    str_to_float(value)
                                ' A value above 0.001 sets the flag at axis offset 4 (offset 5 for
                                ' 梁My下). A smaller value leaves the flag as it was, and only
                                ' col_init clears it.
                                If datf(tpos * Dn + 9) > 0.001 Then
                                    dati(tpos * Sn + 4) = 1
                                End If
                            End If
                        Case "梁My下"
                            If tpos <> -1 Then
                                datf(tpos * Dn + 10) = _
                                    str_to_float(value)
                                If datf(tpos * Dn + 10) > 0.001 Then
                                    dati(tpos * Sn + 5) = 1
                                End If
                            End If
                        Case "hd"
                            If tpos <> -1 Then
                                datf(tpos * Dn + 11) = _
                                    str_to_float(value)
                            End If
                        Case "n"
                            If tpos <> -1 Then
                                datf(tpos * Dn + 12) = _
                                    str_to_float(value)
                            End If
                        Case "軸力割増し"
                            If tpos <> -1 Then
                                datf(tpos * Dn + 13) = _
                                    str_to_float(value)
                            End If
                        Case "QS"
                            If tpos <> -1 Then datf(44 + tpos) = _
                                                str_to_float(value)
                    End Select

                ElseIf reader.NodeType = Xml.XmlNodeType.EndElement Then
                    If reader.Name = "X形配筋" Then
                        key_x = 0
                    ElseIf reader.Name = "Place" Then
                        tpos = -1
                    ElseIf reader.Name = "Record" Then
                        col_201 = 1
                        Exit Function
                    End If
                End If
            End While

        Catch ex As Xml.XmlException
            Throw
        Catch

            col_201 = 0
            Exit Function

        End Try

        ' Not reached by input that ends before the closing Record tag: the reader throws an XML
        ' error, which is passed on.
        col_201 = 0

    End Function

    ''' <summary>
    ''' Opens FilWrk as file number 1, writes record n and closes it again. title_fil gets the
    ''' one-based offset (n - 1) * datsize + 1, so with datsize 477 record 3 starts at 955. The
    ''' FilePut calls pass no position and continue from the file's current position. After the
    ''' title come 90 Singles of 4 bytes and 33 Shorts of 2 bytes, 426 bytes in all.
    ''' </summary>
    Private Function col_170(ByVal datf() As Single, ByVal dati() As Integer, _
                            ByVal resf() As Single, ByVal ud() As Integer, _
                            ByVal title As String, _
                            ByVal kei_mat() As Integer, _
                            ByVal n As Integer, _
                            Optional ByVal flag As Integer = 0) As Integer
        Dim i As Integer
        Dim p As Short

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        Call title_fil(title, 0, (n - 1) * datsize + 1)

        ' The upper slices of datf and resf go out from the highest index down, before the lower
        ' slices in order. So datf(47) is the first Single after the title, and any reader must
        ' mirror this order.
        For i = Dnmax To 28 Step -1
            FilePut(1, datf(i))
        Next


        For i = 0 To 27
            FilePut(1, datf(i))
        Next i

        For i = Rnmax To 32 Step -1
            FilePut(1, resf(i))
        Next i
        For i = 0 To 31
            FilePut(1, resf(i))
        Next i


        For i = 0 To 11
            p = dati(i)
            FilePut(1, p)
        Next i
        For i = 0 To 10
            p = kei_mat(i)
            FilePut(1, p)
        Next i
        p = dati(12)
        FilePut(1, p)
        p = dati(13)
        FilePut(1, p)
        ' Three codes share one Short: dati(14) as units, dati(15) as tens and dati(16) as
        ' hundreds, so each must stay within 0 to 9 to be separable. For example, 2, 1 and 0 give
        ' 12.
        p = dati(14) + 10 * dati(15) + 100 * dati(16)
        FilePut(1, p)
        For i = Snmax To 17 Step -1
            p = dati(i)
            FilePut(1, p)
        Next i
        p = ud(0)
        FilePut(1, p)
        p = ud(1)
        FilePut(1, p)

        FileClose(1)

        col_170 = 1

    End Function

    ''' <summary>
    ''' Sets per-record defaults before each parse. In datf's axis blocks, offsets 12 and 13
    ''' (indices 12, 13, 26, 27) start at 1 and the rest at 0. In dati's, offset 2 (indices 2, 8)
    ''' starts at 100 and offset 3 (indices 3, 9) at 2. Any element a record lacks leaves these
    ''' defaults in its written record. kei_mat is left as get_kei_mat filled it.
    ''' </summary>
    Private Sub col_init(ByRef datf() As Single, ByRef dati() As Integer, _
                                ByRef resf() As Single, ByRef ud() As Integer, _
                                ByRef title As String, ByRef kei_mat() As Integer)

        Dim i As Integer

        For i = 0 To 27
            If i Mod Dn >= 12 Then
                datf(i) = 1
            Else
                datf(i) = 0
            End If
        Next i

        For i = 28 To Dnmax
            datf(i) = 0.0!
        Next i

        datf(28) = 21
        datf(29) = 40
        datf(36) = 1.5
        datf(37) = 1.5

        For i = 0 To 11
            If i Mod Sn = 2 Then
                dati(i) = 100
            ElseIf i Mod Sn = 3 Then
                dati(i) = 2
            Else
                dati(i) = 0
            End If
        Next i

        For i = 12 To Snmax
            dati(i) = 0
        Next i
        dati(12) = 4

        For i = 0 To 1
            ud(i) = 0
        Next i

        For i = 0 To Rnmax
            resf(i) = 0!
        Next i

        title = ""

    End Sub

    ''' <summary>
    ''' Fills the shared tables bar_m_c with 3 entries and bar_d_c and bar_at with 11 each over the
    ''' same indices, resets shared counters and sets datsize. The counter reset here is not
    ''' col_200's local variable of the same name.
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

        bar_at(0) = 0.71!
        bar_at(1) = 1.27!
        bar_at(2) = 1.99!
        bar_at(3) = 2.87!
        bar_at(4) = 3.87!
        bar_at(5) = 5.07!
        bar_at(6) = 6.42!
        bar_at(7) = 7.94!
        bar_at(8) = 9.57!
        bar_at(9) = 11.4!
        bar_at(10) = 13.4!

        con_use = 21
        con_g = 24
        con_mat = 0
        counter = 0
        current = 0
        mode = 0
        t_count = 0
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub

End Class
