''' <summary>
''' Converts the "Record" elements of the XML file into fixed-size binary joint records, with the
''' same flow as CColSR. panel_200 drives the reader, panel_init resets the arrays, panel_201 fills
''' them, and panel_170 writes each accepted record at the next slot. Inside a record, the four
''' member elements set type to 1 through 4, and type decides where the B, D, bar, L, dt and H
''' values land in datf and dati. ext_def must run first, because it supplies bar_d_c to the bar
''' parser and datsize to the writer.
''' </summary>
Public Class CPanel

    ''' <summary>
    ''' Last datf index; panel_170 writes 30 singles in index order.
    ''' </summary>
    Const Dnmax As Integer = 29
    Const Snmax As Integer = 19
    Const Rnmax As Integer = 21
    Const DATA_BYTE_OLD As Integer = 291
    ''' <summary>
    ''' Goes into datsize, which spaces the records in the work file.
    ''' </summary>
    Const DATA_BYTE As Integer = 321

    Const MAX_TYPE As Integer = 9

    Const BEAM_L As Integer = 0
    Const BEAM_R As Integer = 1
    Const COL_B As Integer = 2
    Const COL_T As Integer = 3

    ''' <summary>
    ''' These four names set type to 1, 2, 3 and 4 in panel_201, in this order.
    ''' </summary>
    Const TAG_NAME1 As String = "左の梁"
    Const TAG_NAME2 As String = "右の梁"
    Const TAG_NAME3 As String = "下の柱"
    Const TAG_NAME4 As String = "上の柱"

    Function panel_200() As Integer
        Dim datf(Dnmax) As Single
        Dim dati(Snmax) As Integer
        Dim resf(Rnmax) As Single

        Dim title As String
        Dim kei_mat() As Integer
        Dim counter As Integer

        ReDim kei_mat(10)
        counter = 0

        Dim reader As System.Xml.XmlTextReader = New System.Xml.XmlTextReader(XmlFileName)
        ext_def()
        get_kei_mat(kei_mat)

        Try
            While reader.Read()
                If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                    If (reader.Name = "Record") Then
                        ' Reset before every record, because the arrays are reused across the
                        ' loop.
                        panel_init(datf, dati, resf, title, kei_mat)
                        If panel_201(datf, dati, resf, title, kei_mat, reader) > 0 Then
                            counter = counter + 1
                            ' counter is incremented first, so slots start at 1, and a rejected
                            ' record leaves no gap.
                            panel_170(datf, dati, resf, title, kei_mat, counter, 1)
                        End If
                    End If
                End If
            End While
        Catch
            ' Any exception, including an XmlException rethrown by panel_201, discards the count
            ' and closes file 1 in case panel_170 was mid-write.
            counter = 0
            FileClose(1)
        End Try

        reader.Close()
        panel_200 = counter
    End Function

    Private Function panel_201(ByRef datf() As Single, ByRef dati() As Integer, ByRef resf() As Single, ByRef title As String, ByRef kei_mat() As Integer, ByRef reader As System.Xml.XmlTextReader) As Integer

        Dim tagname As String
        Dim pos As Integer = 0
        Dim xtext As String
        ' type is 0 outside the four member elements, so member fields found there are ignored;
        ' each member's end tag sets it back to 0.
        Dim type As Integer = 0

        Try
            While reader.Read()
                If (reader.NodeType = System.Xml.XmlNodeType.Element) Then
                    tagname = reader.Name
                    Select Case tagname
                        Case "接合部の形式"
                            dati(0) = GetIntAttr(reader, "ID")
                        Case TAG_NAME1
                            type = 1
                        Case TAG_NAME2
                            type = 2
                        Case TAG_NAME3
                            type = 3
                        Case TAG_NAME4
                            type = 4
                    End Select
                ElseIf (reader.NodeType = System.Xml.XmlNodeType.Text) Then
                    xtext = reader.Value

                    Select Case tagname
                        Case "Name"
                            title = xtext
                        Case "B"
                            ' B sits at 3 × (type − 1), giving 0, 3, 6 or 9, and D follows at +1.
                            ' For example, D under 下の柱 (type 3) goes to datf(7).
                            If type = 1 Then
                                datf(0) = str_to_float(xtext)
                            ElseIf type = 2 Then
                                datf(3) = str_to_float(xtext)
                            ElseIf type = 3 Then
                                datf(6) = str_to_float(xtext)
                            ElseIf type = 4 Then
                                datf(9) = str_to_float(xtext)
                            End If

                        Case "D"
                            If type = 1 Then
                                datf(1) = str_to_float(xtext)
                            ElseIf type = 2 Then
                                datf(4) = str_to_float(xtext)
                            ElseIf type = 3 Then
                                datf(7) = str_to_float(xtext)
                            ElseIf type = 4 Then
                                datf(10) = str_to_float(xtext)
                            End If
                        Case "上端主筋"
                            If type = 1 Then
                                ' Only the beams have bars: the left beam uses dati 1 to 3 with
                                ' shared slots 9 and 10, the right beam uses dati 4 to 6 with 11
                                ' and 12, and the top and bottom bars of one beam pass the same
                                ' last slot.
                                get_bar_data1(xtext, bar_d_c, 11, dati(1), pos, dati(9))
                            ElseIf type = 2 Then
                                get_bar_data1(xtext, bar_d_c, 11, dati(4), pos, dati(11))
                            End If
                        Case "下端主筋"
                            If type = 1 Then
                                get_bar_data1(xtext, bar_d_c, 11, dati(2), pos, dati(9))
                            ElseIf type = 2 Then
                                get_bar_data1(xtext, bar_d_c, 11, dati(5), pos, dati(11))
                            End If
                        Case "スラブ筋"
                            If type = 1 Then
                                get_bar_data1(xtext, bar_d_c, 11, dati(3), pos, dati(10))
                            ElseIf type = 2 Then
                                get_bar_data1(xtext, bar_d_c, 11, dati(6), pos, dati(12))
                            End If
                        Case "L"
                            If type = 1 Then
                                ' L and dt are read only for beams (13/15 and 2/5), and H only for
                                ' columns (17/19); other types skip them.
                                datf(13) = str_to_float(xtext)
                            ElseIf type = 2 Then
                                datf(15) = str_to_float(xtext)
                            End If
                        Case "dt"
                            If type = 1 Then
                                datf(2) = str_to_float(xtext)
                            ElseIf type = 2 Then
                                datf(5) = str_to_float(xtext)
                            End If
                        Case "H"
                            If type = 3 Then
                                datf(17) = str_to_float(xtext)
                            ElseIf type = 4 Then
                                datf(19) = str_to_float(xtext)
                            End If
                        Case "コンクリート材料"
                            ' Not gated by type, so this element is taken anywhere within the
                            ' record.
                            get_concrete_data(xtext, dati(18), datf(23))
                    End Select
                ElseIf (reader.NodeType = System.Xml.XmlNodeType.EndElement) Then
                    Select Case reader.Name
                        Case "Record"
                            panel_201 = 1
                            Exit Function
                        Case TAG_NAME1, TAG_NAME2, TAG_NAME3, TAG_NAME4
                            type = 0
                    End Select
                End If
            End While
        Catch ex As System.Xml.XmlException
            Throw
        Catch

            panel_201 = 0
            Exit Function
        End Try

        ' The input ended before the Record end tag, so the partial record is not written.
        panel_201 = 0

    End Function

    ''' <summary>
    ''' Sets the same tables and settings as CColSR.ext_def without calling stl_def or stl_def_add,
    ''' and puts the panel record sizes into datsize and datsize_old.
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

        con_use = 21.0
        con_g = 24.0
        con_mat = 0
        counter = 0
        current = 0
        mode = 0
        t_count = 0

        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

    End Sub

    ''' <summary>
    ''' Opens FilWrk as file 1 for each record and closes it before returning.
    ''' </summary>
    Private Function panel_170(ByVal datf() As Single, ByVal dati() As Integer, ByVal resf() As Single, ByVal title As String, ByVal kei_mat() As Integer, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer
        Dim i As Integer
        Dim wd2 As Short

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        ' Record n starts at byte (n − 1) × 321 + 1, so n = 2 starts at 322. After the title come
        ' 30 + 22 singles (208 bytes) and 20 + 11 shorts (62 bytes), 270 bytes in all.
        Call title_fil(title, 0, (n - 1) * datsize + 1)

        For i = 0 To Dnmax
            FilePut(1, datf(i))
        Next

        For i = 0 To Rnmax
            FilePut(1, resf(i))
        Next

        For i = 0 To Snmax
            ' Converting to Short throws OverflowException outside −32768 to 32767, and panel_200
            ' turns that into a count of 0.
            wd2 = dati(i)
            FilePut(1, wd2)
        Next

        For i = 0 To 10
            wd2 = kei_mat(i)
            FilePut(1, wd2)
        Next

        FileClose(1)

        panel_170 = 1

    End Function

    Private Sub panel_init(ByRef datf() As Single, ByRef dati() As Integer, ByRef resf() As Single, ByRef title As String, ByRef kei_mat() As Integer)
        Dim i As Integer

        ' Index 21 defaults to 0.75 and 22 to 1.1. Index 23 defaults to
        ' 21.0 and is where get_concrete_data writes.
        For i = 0 To Dnmax
            ' Slots 2, 5, 8 and 11, offset 2 of each three-slot member block, default to 60.0;
            ' panel_201's dt text overwrites only 2 and 5.
            If i = 2 Or i = 5 Or i = 8 Or i = 11 Then
                datf(i) = 60.0
            ElseIf i = 21 Then
                datf(i) = 0.75
            ElseIf i = 22 Then
                datf(i) = 1.1
            ElseIf i = 23 Then
                datf(i) = 21.0
            Else
                datf(i) = 0
            End If
        Next

        For i = 0 To Snmax
            ' Slots 9 and 11 are the last slots that the beam bar calls receive, so they start at
            ' 4 unless a bar call changes them; the slab bar slots 10 and 12 start at 0.
            If i = 9 Or i = 11 Or i = 13 Or i = 14 Then
                dati(i) = 4
            ElseIf i = 15 Or i = 16 Or i = 17 Then
                dati(i) = 1
            Else
                dati(i) = 0
            End If
        Next

        For i = 0 To Rnmax
            resf(i) = 0
        Next

        title = ""

    End Sub

End Class
