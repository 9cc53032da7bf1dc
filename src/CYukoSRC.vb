' Converts each Record element of the XML file named by XmlFileName that reads through to its end
' tag into one 573-byte slot of the binary file FilWrk. The records carry bar, concrete and mesh
' data plus steel shape and grade fields for the ends and the centre. beam_200 calls ext_def to
' fill the shared bar tables and set datsize. Then, for each Record, beam_init resets the arrays
' and title, beam_201 fills them from the child elements, and beam_170 writes them with kei_mat
' into slot n. ext_def must run before any write, since slot positions depend on datsize.
Option Strict Off
Option Explicit On

Imports System.Xml

Public Class CYukoSRC
    Public Const Dn = 29
    Public Const Sn = 29
    Public Const Rn = 39

    ''' <summary>
    ''' Slot stride in bytes. The numeric part that beam_170 writes is 522 bytes: 30 Singles of 4,
    ''' 30 Shorts of 2, 40 Doubles of 8 and 11 Shorts of 2. That leaves 51 bytes of each slot beyond
    ''' it.
    ''' </summary>
    Private Const DATA_BYTE = 573

    ''' <summary>
    ''' bar_at is indexed in step with bar_d_c, so both must keep eleven entries in the same order.
    ''' Setting datsize here is what lets beam_170 place each slot.
    ''' </summary>
    Public Sub ext_def()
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
    End Sub

    Public Function beam_170(ByVal datf() As Single, ByVal dati() As Integer, ByVal resf() As Double, ByVal kei_mat() As Integer, ByVal title As String, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer

        ' Opens and closes file number 1 for each record, so that number must be free whenever
        ' this runs.
        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        ' Binary positions are 1-based, so record n starts at (n - 1) * datsize + 1. With datsize
        ' 573, record 2 starts at byte 574. The FilePut calls continue from the current position.
        title_fil(title, 0, (n - 1) * datsize + 1)

        For i = 0 To Dn
            FilePut(1, datf(i))
        Next

        Dim data As Short
        For i = 0 To Sn
            ' Each Integer is narrowed to Short on write. A value outside -32768 to 32767 throws
            ' OverflowException.
            data = dati(i)
            FilePut(1, data)
        Next

        For i = 0 To Rn
            FilePut(1, resf(i))
        Next

        For i = 0 To 10
            data = kei_mat(i)
            FilePut(1, data)
        Next


        FileClose(1)

        beam_170 = 1
    End Function

    Public Function beam_200() As Integer

        Dim n As Integer = 0
        Dim reader As XmlTextReader = New XmlTextReader(XmlFileName)
        ' With no resolver, external entities and DTDs are not fetched while the file is read.
        reader.XmlResolver = Nothing

        Dim datf(Dn) As Single
        Dim dati(Sn) As Integer
        Dim resf(Rn) As Double
        Dim kei_mat(10) As Integer
        Dim title As String

        ' Must come before the loop, because beam_170 computes file positions from datsize, which
        ' is set here.
        ext_def()

        get_kei_mat(kei_mat)
        ' Starts FilWrk empty so that slot numbering begins at 1. The previous contents survive
        ' only as the FilTmp copy.
        If System.IO.File.Exists(FilWrk) Then
            FileCopy(FilWrk, FilTmp)
            System.IO.File.Delete(FilWrk)
        End If

        Try
            While reader.Read
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then
                        ' Every record starts from the defaults, so values from a previous record
                        ' never carry into one that omits an element.
                        beam_init(datf, dati, resf, title)
                        ' n counts only records that reached their end tag, so the written slots
                        ' stay contiguous.
                        If beam_201(datf, dati, resf, title, reader) > 0 Then
                            n = n + 1
                            beam_170(datf, dati, resf, kei_mat, title, n, 1)
                        End If
                    End If
                End If
            End While
        Catch
            ' Any failure reports zero records, including an XmlException passed on by beam_201.
            ' Slots already written stay in FilWrk. Closing file number 1 covers a failure inside
            ' beam_170 while the file is open.
            n = 0
            FileClose(1)
        End Try

        reader.Close()

        beam_200 = n
    End Function

    ''' <summary>
    ''' Reads one Record up to its end tag and returns 1. It passes an XML error on, and returns 0
    ''' on any other exception. Omitted elements keep their beam_init values.
    ''' </summary>
    Private Function beam_201(ByRef datf() As Single, ByRef dati() As Integer, ByRef resf() As Double, ByRef title As String, ByRef reader As XmlTextReader) As Integer

        Dim s1, s2 As String
        Dim num2 As Integer
        Dim n, j As Integer

        Try
            Dim nowNodeName As String
            While reader.Read
                If reader.NodeType = XmlNodeType.Element Then
                    nowNodeName = reader.Name
                ElseIf reader.NodeType = XmlNodeType.Text Then
                    Dim nowValue As String = reader.Value
                    ' nowNodeName holds the last element name seen, so each Text node is matched
                    ' to its enclosing element. An empty element yields no Text node and keeps its
                    ' default.
                    Select Case nowNodeName
                        Case "Name" : title = nowValue
                        Case "B" : datf(0) = str_to_float(nowValue)
                        Case "D" : datf(1) = str_to_float(nowValue)
                        Case "H" : datf(2) = str_to_float(nowValue)
                        Case "L" : datf(3) = str_to_float(nowValue)
                        Case "QL" : datf(4) = str_to_float(nowValue)
                        Case "dt" : datf(5) = str_to_float(nowValue)
                        Case "α" : datf(6) = str_to_float(nowValue)
                        ' n is only a scratch out-argument here and in the bar cases below. Its
                        ' value is overwritten before the mesh and steel cases test it.
                        Case "コンクリート材料" : get_concrete_data(nowValue, n, datf(10))
                        ' Both end arrangements write dati(0), so whichever of the two elements
                        ' comes later in the record decides it.
                        Case "左端配筋"
                            get_bar_data1(nowValue, bar_d_c, 10, dati(1), dati(2), dati(0))
                        Case "右端配筋"
                            get_bar_data1(nowValue, bar_d_c, 10, dati(3), dati(4), dati(0))
                        Case "スラブ筋"
                            get_bar_data1(nowValue, bar_d_c, 10, dati(5), n, dati(6))
                        Case "縦補強筋"
                            get_bar_data1(nowValue, bar_d_c, 10, dati(10), n, dati(11))
                            dati(9) = 1
                        Case "斜め補強筋"
                            get_bar_data1(nowValue, bar_d_c, 10, dati(13), n, dati(14))
                            dati(12) = 1
                        Case "ワイヤメッシュ筋"
                            get_sub_string(nowValue, "-", s1, s2, n)
                            ' When n is -1, the mesh fields and the dati(15) flag keep their
                            ' defaults. Otherwise a first part of 28 gives code 0 and 32 gives
                            ' code 1. Any other first part gives code 2 and keeps its number in
                            ' datf(7).
                            If n <> -1 Then
                                If s1 = "28" Then
                                    dati(16) = 0
                                ElseIf s1 = "32" Then
                                    dati(16) = 1
                                Else
                                    dati(16) = 2
                                    datf(7) = str_to_float(s1)
                                End If
                                datf(8) = str_to_float(s2)
                                dati(15) = 1
                            End If
                        ' Only the text after the first "-" is used. Each pass stores s1 as a
                        ' number in the next slot from datf(12) and continues on s2. A negative
                        ' num2 ends the loop after storing, so at most five parts fill datf(12) to
                        ' datf(16) and any further parts are dropped. Slots not reached keep 0
                        ' from beam_init.
                        Case "鉄骨形状-端部"
                            get_sub_string(nowValue, "-", s1, s2, n)
                            If n <> -1 Then
                                Dim p As String = s2
                                For j = 0 To 4
                                    get_sub_string(p, "x", s1, s2, num2)
                                    datf(j + 12) = str_to_float(s1)
                                    If num2 < 0 Then
                                        Exit For
                                    Else
                                        p = s2
                                    End If
                                Next j
                            End If
                        ' Same parsing as for the end shape, but into datf(17) to datf(21). With j
                        ' at most 4, the highest index is 21, well within Dn.
                        Case "鉄骨形状-中央"
                            get_sub_string(nowValue, "-", s1, s2, n)
                            If n <> -1 Then
                                Dim p As String = s2
                                For j = 0 To 4
                                    get_sub_string(p, "x", s1, s2, num2)
                                    datf(j + 17) = str_to_float(s1)
                                    If num2 < 0 Then
                                        Exit For
                                    Else
                                        p = s2
                                    End If
                                Next j
                            End If
                        ' Six grade names map to codes 0 to 5. Any other text leaves dati(19) at
                        ' its beam_init value of 0, which is the same code as SS400.
                        Case "鉄骨材料-端部"
                            If nowValue = "SS400" Then
                                dati(19) = 0
                            ElseIf nowValue = "SN400" Then
                                dati(19) = 1
                            ElseIf nowValue = "SM490" Then
                                dati(19) = 2
                            ElseIf nowValue = "SN490" Then
                                dati(19) = 3
                            ElseIf nowValue = "SM520" Then
                                dati(19) = 4
                            ElseIf nowValue = "SA440" Then
                                dati(19) = 5
                            End If
                        ' Same grade codes as for the ends, stored in dati(20). An unlisted name
                        ' also leaves 0.
                        Case "鉄骨材料-中央"
                            If nowValue = "SS400" Then
                                dati(20) = 0
                            ElseIf nowValue = "SN400" Then
                                dati(20) = 1
                            ElseIf nowValue = "SM490" Then
                                dati(20) = 2
                            ElseIf nowValue = "SN490" Then
                                dati(20) = 3
                            ElseIf nowValue = "SM520" Then
                                dati(20) = 4
                            ElseIf nowValue = "SA440" Then
                                dati(20) = 5
                            End If

                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.Name = "Record" Then
                        Return 1
                    End If
                End If
            End While
        Catch ex As XmlException
            Throw
        Catch
            Return 0
        End Try

        Return 0
    End Function

    Public Sub beam_init(ByRef datf() As Single, ByRef dati() As Integer, ByRef resf() As Double, ByRef title As String)

        Dim i As Integer

        For i = 0 To Dn
            datf(i) = 0
        Next

        ' These are defaults for fields a record may omit. No element sets datf(9), so every
        ' record read by beam_200 carries 295 there.
        datf(5) = 60
        datf(6) = 1
        datf(9) = 295

        For i = 0 To Sn
            dati(i) = 0
        Next

        ' Defaults for the bar arrangement fields, which are used when a record omits the matching
        ' element.
        dati(0) = 4
        dati(1) = 2
        dati(2) = 2
        dati(3) = 2
        dati(4) = 2
        dati(10) = 1
        dati(11) = 1
        dati(13) = 1
        dati(14) = 1
        dati(17) = 1
        ' No element in beam_201 sets dati(21) or dati(17), so every record read by beam_200
        ' carries 1 in both.
        dati(21) = 1

        For i = 0 To Rn
            resf(i) = 0.0#
        Next

        title = ""
    End Sub
End Class
