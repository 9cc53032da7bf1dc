' Reads beam records from the XML file named by XmlFileName and writes each complete one to FilWrk
' as a fixed-stride binary record. beam_200 first calls ext_def to fill the shared bar tables and
' reset the shared counters. It then calls get_kei_mat once for the whole file. For each Record
' element, beam_init resets the working arrays, beam_201 fills them from that record's child
' elements, and beam_170 writes them out. The reader is shared: beam_201 advances it to the
' record's end tag, so the outer loop resumes after that record.
Imports System.Xml

Public Class CBeamF
    ''' <summary>
    ''' These are upper indexes, not lengths: datf has 15 slots, dati 25, resf 60 and resi 20.
    ''' beam_init and beam_170 loop up to these bounds, so changing one changes the written layout.
    ''' </summary>
    Private Const Dn As Integer = 14, Sn As Integer = 24
    Private Const Rn As Integer = 59, Rni As Integer = 19
    Private Const MAX_RESF As Integer = 31, DATA_BYTE_OLD As Integer = 475
    ''' <summary>
    ''' ext_def copies this into datsize as the stride between records, and beam_170 places record n
    ''' at (n - 1) * 475 + 1, so record 3 starts at byte 951.
    ''' </summary>
    Private Const DATA_BYTE As Integer = 475

    Public Function beam_200() As Integer
        Dim datf(Dn) As Single, dati(Sn) As Integer, reader As XmlTextReader
        Dim resf(Rn) As Single, resi(Rni) As Integer, title As String, read_count As Integer, kei_mat(10) As Integer

        read_count = 0
        reader = New XmlTextReader(XmlFileName)
        ' With no resolver, the reader does not fetch external resources such as DTDs.
        reader.XmlResolver = Nothing

        ext_def()
        ' kei_mat is filled only here, and beam_init does not touch it, so every record written
        ' for this file carries the same eleven kei_mat values.
        get_kei_mat(kei_mat)
        Try
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then

                    If reader.Name = "Record" Then
                        beam_init(datf, dati, resf, resi, title, kei_mat)

                        ' Consumes input up to this record's closing tag. It returns 0 on an error
                        ' other than an XML error, which it passes on.
                        If beam_201(datf, dati, resf, resi, title, kei_mat, reader) > 0 Then
                            read_count = read_count + 1
                            ' read_count is incremented first, so the first stored record gets n =
                            ' 1 and offset 1, the start of the binary file.
                            beam_170(datf, dati, resf, resi, title, kei_mat, read_count, FUNC_OK)
                        End If
                    End If
                End If
            End While
        Catch
            ' Any exception, including an XML error passed on by beam_201, makes the caller see 0
            ' even if earlier records were already written, and file number 1 is closed in case
            ' beam_170 failed while it was open.
            read_count = 0
            FileClose(1)
        End Try

        reader.Close()
        beam_200 = read_count
    End Function
    Private Function beam_201( _
    ByRef datf() As Single, ByRef dati() As Integer, ByRef resf() As Single, ByRef resi() As Integer, _
    ByRef title As String, ByRef kei_mat() As Integer, ByRef reader As XmlTextReader) As Integer
        Dim curr_name As String
        Try
            ' The result is 1 only when this record's closing tag is reached; leaving the loop any
            ' other way yields the function's default 0.
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    ' curr_name is not cleared by end tags, so a text node is routed by the last
                    ' start tag seen before it.
                    curr_name = reader.Name
                ElseIf reader.NodeType = XmlNodeType.Text Then
                    Dim value As String = reader.Value
                    Select Case curr_name
                        Case "Name"
                            title = value

                        Case "B"
                            datf(0) = str_to_float(value)
                        Case "D"
                            datf(1) = str_to_float(value)
                        Case "L"
                            datf(5) = str_to_float(value)
                        Case "検定位置"
                            datf(8) = str_to_float(value)


                        Case "端部ML"
                            datf(2) = str_to_float(value)
                        Case "端部ME"
                            datf(4) = str_to_float(value)
                        Case "中央ML"
                            datf(3) = str_to_float(value)
                        Case "端部ld"
                            datf(6) = str_to_float(value)

                        Case "端部上端主筋"
                            ' All four main-bar entries pass dati(16) as their last argument and
                            ' use bar_d_c with the 11 entries that ext_def fills, so ext_def must
                            ' run before parsing.
                            get_bar_data1(value, bar_d_c, 11, dati(0), dati(1), dati(16))
                        Case "端部下端主筋"
                            get_bar_data1(value, bar_d_c, 11, dati(2), dati(3), dati(16))
                        Case "中央上端主筋"
                            get_bar_data1(value, bar_d_c, 11, dati(6), dati(7), dati(16))
                        Case "中央下端主筋"
                            get_bar_data1(value, bar_d_c, 11, dati(8), dati(9), dati(16))

                        Case "端部ST"
                            ' Both stirrup entries share dati(17) in the same way.
                            get_bar_data2(value, bar_d_c, 11, dati(4), dati(17), dati(5))
                        Case "中央ST"
                            get_bar_data2(value, bar_d_c, 11, dati(10), dati(17), dati(11))
                        Case "コンクリート材料"
                            ' datf(10) starts at 21 from beam_init, and in this parser it can
                            ' change only through this call.
                            get_concrete_data(value, dati(15), datf(10))
                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.Name = "Record" Then
                        Return 1
                    End If
                End If
            End While

        Catch ex As XmlException
            ' An XML error goes up to beam_200, which then reports 0 records; any other failure
            ' returns 0 for this record only, so that record is not written.
            Throw
        Catch
            beam_201 = 0
        End Try
    End Function
    ''' <summary>
    ''' Fills the shared tables: bar_m_c at indexes 0 to 2, and bar_d_c and bar_at at indexes 0 to
    ''' 10. It also resets the shared counters and sets datsize, which beam_170 uses for record
    ''' offsets.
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
    ''' <summary>
    ''' Opens FilWrk for each record and passes title_fil the offset (n - 1) * datsize + 1. It then
    ''' writes 17 Singles (datf(9), datf(10), datf(0..8), six zeros) and 27 Shorts (dati(17),
    ''' dati(16), dati(0..15), nine zeros), followed by 60 resf Singles and 31 Shorts from resi and
    ''' kei_mat: 424 bytes after the title.
    ''' </summary>
    Private Function beam_170( _
    ByVal datf() As Single, ByVal dati() As Integer, _
    ByVal resf() As Single, ByVal resi() As Integer, _
    ByVal title As String, ByVal kei_mat() As Integer, ByVal n As Integer, _
    Optional ByVal flag As Integer = FUNC_NG) As Integer
        Dim sdata As Short
        Dim zero As Single = 0

        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
        title_fil(title, 0, (n - 1) * datsize + 1)

        FilePut(1, datf(9))
        FilePut(1, datf(10))

        For i As Integer = 0 To 8
            FilePut(1, datf(i))
        Next

        For i As Integer = 9 To Dn
            FilePut(1, zero)
        Next

        ' Each Integer is narrowed to a 2-byte Short before writing, so values must lie within
        ' -32768 to 32767.
        sdata = dati(17)
        FilePut(1, sdata)
        sdata = dati(16)
        FilePut(1, sdata)

        For i As Integer = 0 To 15
            sdata = dati(i)
            FilePut(1, sdata)
        Next

        sdata = 0
        ' dati(16) and dati(17) went first, so their slots, together with the rest up to Sn, are
        ' written as zeros here.
        For i As Integer = 16 To Sn
            FilePut(1, sdata)
        Next
        For i As Integer = 0 To Rn
            FilePut(1, resf(i))
        Next
        For i As Integer = 0 To Rni
            sdata = resi(i)
            FilePut(1, sdata)
        Next
        For i As Integer = 0 To 10
            sdata = kei_mat(i)
            FilePut(1, sdata)
        Next

        FileClose(1)
        beam_170 = FUNC_OK
    End Function
    ''' <summary>
    ''' Resets one record's working arrays before parsing; the non-zero defaults are what gets
    ''' written when a record lacks the matching element.
    ''' </summary>
    Private Sub beam_init( _
    ByRef datf() As Single, ByRef dati() As Integer, _
    ByRef resf() As Single, ByRef resi() As Integer, _
    ByRef title As String, ByRef kei_mat() As Integer)
        Dim i As Integer
        For i = 0 To Dn
            datf(i) = 0
        Next
        datf(10) = 21
        ' beam_201 never assigns datf(9), so beam_170 writes 40 as the first value of every
        ' record.
        datf(9) = 40

        For i = 0 To Sn
            ' dati(4) and dati(10) start at 2; they are passed to the 端部ST and 中央ST calls in
            ' beam_201.
            If i = 4 Or i = 10 Then
                dati(i) = 2
            Else
                dati(i) = 0
            End If
        Next

        dati(13) = 1
        dati(14) = 1
        dati(16) = 4

        For i = 0 To Rn
            resf(i) = 0
        Next
        For i = 0 To Rni
            resi(i) = 0
        Next

        title = ""

    End Sub
End Class
