' Reads each Record element from the XML file named by XmlFileName and stores it as a fixed-layout
' binary record in the work file FilWrk. base_n_200 first calls ext_def to fill this class's bar
' tables and reset the shared counters. Then, for every Record, base_n_init resets the buffers,
' base_n_201 fills them, and base_n_170 writes them at the 1-based slot counter. base_n_201 tracks
' which section element encloses the current text, so repeated tag names such as B and D land in
' different fields. The result is the number of records written, or 0 after any exception.
Option Strict Off
Option Explicit On

Imports System
Imports System.Math
Imports System.Xml

Public Class CBase_n
#Region "定数宣言"

    Private Const EPS As Single = 0.001
    Private Const EPP As Single = 0.0001

    ''' <summary>
    ''' Dn is 14, so datf has 15 entries.
    ''' </summary>
    Private Const Dn As Integer = 14
    ''' <summary>
    ''' Sn and Rn are upper bounds, so dati has 16 entries and resf has 22.
    ''' </summary>
    Private Const Sn As Integer = 15
    Private Const Rn As Integer = 21
    Private Const MAX_BAR As Integer = 10
    ''' <summary>
    ''' ext_def copies DATA_BYTE into datsize, the stride between records. base_n_170 writes 182
    ''' bytes after the title: 60 for datf, 32 for dati, 88 for resf and 2 for the trailing zero.
    ''' </summary>
    Private Const DATA_BYTE_OLD As Integer = 203
    Private Const DATA_BYTE As Integer = 233
    ''' <summary>
    ''' These tables belong to this class and are filled by ext_def. bar_n and bar_at are parallel
    ''' by index, and bar_mat is the list that get_list_index searches.
    ''' </summary>
    Private bar_n(MAX_BAR) As Integer
    Private bar_at(MAX_BAR) As Single
    Private bar_mat(2) As String
#End Region

    Public Function base_n_200() As Integer

        Dim datf(Dn) As Single
        Dim dati(Sn) As Integer
        Dim resf(Rn) As Single

        Dim counter As Integer
        Dim reader As XmlTextReader
        Dim title As String

        counter = 0
        reader = New XmlTextReader(XmlFileName)
        ' Clearing the resolver stops the reader from fetching external DTDs or entities that the
        ' file refers to.
        reader.XmlResolver = Nothing

        ' ext_def must precede parsing because base_n_201 builds its bar names from bar_n. If
        ' bar_n were still zero, every name would be "D0".
        Call ext_def()


        Try
            Do While reader.Read()

                If reader.NodeType = XmlNodeType.Element Then
                    If reader.Name = "Record" Then

                        ' Defaults are restored for each Record, so a tag missing from one record
                        ' does not inherit the previous record's value.
                        Call base_n_init(datf, dati, resf, title)

                        ' base_n_201 reads through the matching end tag. counter is raised before
                        ' the write, so the second record goes to offset (2 - 1) * 233 + 1 = 234.
                        If base_n_201(datf, dati, resf, title, reader) > 0 Then
                            counter = counter + 1                       '読み込み数
                            Call base_n_170(datf, dati, resf, title, counter, 1)
                        End If

                    End If
                End If
            Loop
        Catch
            ' Any exception, including an XmlException rethrown by base_n_201 or a Short overflow
            ' in base_n_170, zeroes the count. Records already written stay in the file, and file
            ' 1 is closed in case a write was in progress.
            counter = 0
            FileClose(1)
        End Try

        reader.Close()

        base_n_200 = counter


    End Function

    Private Function base_n_201(ByRef datf() As Single,
                                    ByRef dati() As Integer,
                                    ByRef resf() As Single,
                                    ByRef title As String,
                                    ByRef reader As XmlTextReader) As Integer

        Dim data, name As String
        Dim i, iKaisu As Integer
        Dim iWork As Integer
        Dim bar_d(MAX_BAR) As String
        Dim section As Integer

        ' Turns bar_n into names, so bar_n(3) = 19 becomes "D19". Index i still matches bar_at(i),
        ' so the bar helpers see the same 11 entries.
        For i = 0 To MAX_BAR
            bar_d(i) = "D" & bar_n(i)
        Next

        ' section marks the enclosing one: 1 鉄骨部材, 2 ベースプレート, 3 アンカーボルト, 4 根巻き柱, and 0 outside
        ' any of them. Tags such as B and D fill different fields depending on it and are ignored
        ' at 0.
        section = 0

        Try
            Do While reader.Read()

                If reader.NodeType = XmlNodeType.Element Then
                    ' name is also overwritten on end tags below, so text is always matched
                    ' against the latest tag read.
                    name = reader.Name

                    Select Case name
                        Case "鉄骨部材"

                            section = 1

                        Case "ベースプレート"

                            section = 2

                        Case "アンカーボルト"

                            section = 3

                        Case "根巻き柱"

                            section = 4
                    End Select

                ElseIf reader.NodeType = XmlNodeType.Text Then
                    data = reader.Value

                    Select Case name
                        Case "Name"

                            title = data

                        Case "B"
                            If section = 1 Then     'H断面:幅
                                dati(0) = str_to_int(data, 0)
                            ElseIf section = 2 Then 'BaseP:幅
                                dati(2) = str_to_int(data, 0)
                            ElseIf section = 4 Then '根巻き柱:b
                                datf(0) = str_to_float(data)
                            End If

                        Case "D"
                            If section = 1 Then     'H断面:せい
                                dati(12) = str_to_int(data, 0)
                            ElseIf section = 2 Then 'BaseP:せい
                                dati(13) = str_to_int(data, 0)
                            ElseIf section = 4 Then     '根巻き柱:D
                                datf(11) = str_to_float(data)
                            End If

                        Case "F"
                            If section = 3 Then
                                datf(7) = str_to_float(data)     'ボルト材料基準強度(N/mm2)
                            End If

                        Case "径"
                            If section = 3 Then
                                dati(4) = str_to_int(data, 0)      'ボルト径
                            End If

                        Case "本数"
                            If section = 3 Then
                                dati(14) = str_to_int(data, 0)     'ボルト本数
                            End If

                        Case "コンクリート材料"
                            If section = 4 Then
                                ' iWork is scratch and is shared with the HOOP call. datf(9) keeps
                                ' its default of 21 when this tag is absent.
                                Call get_concrete_data(data, iWork, datf(9))    '根巻き柱：コンクリート材料
                            End If

                        Case "H"
                            If section = 4 Then
                                datf(1) = str_to_float(data)                '根巻き柱：H
                            End If

                        Case "主筋"
                            If section = 4 Then
                                ' The iKaisu output is discarded; only dati(5) and dati(7) are
                                ' kept, and dati(7) defaults to 4.
                                Call get_bar_data1(data, bar_d, MAX_BAR, dati(5), iKaisu, dati(7))    '根巻き柱：主筋

                            End If

                        Case "主筋材料"
                            If section = 4 Then
                                ' get_list_index looks the text up in bar_mat with upper bound 2.
                                ' If the tag is absent, dati(9) keeps its default of 1.
                                dati(9) = get_list_index(data, bar_mat, 2)  '根巻き柱：主筋材料インデックス
                            End If


                        Case "HOOP"
                            If section = 4 Then
                                ' The HOOP results go to dati(8) and dati(6), and dati(6) defaults
                                ' to 100.
                                Call get_bar_data2(data, bar_d, MAX_BAR, iWork, dati(8), dati(6))              '根巻き柱：HOOP
                            End If

                        Case "HOOP筋材料"
                            If section = 4 Then
                                dati(10) = get_list_index(data, bar_mat, 2)  '根巻き柱：HOOP筋材料インデックス
                            End If

                        ' These four tags are not gated by section, so they are read at any depth.
                        ' NE goes to datf(10), not to the slot next to NL.
                        Case "NL"
                            datf(2) = str_to_float(data)

                        Case "NE"
                            datf(10) = str_to_float(data)

                        Case "MS"
                            datf(3) = str_to_float(data)

                        Case "QS"
                            datf(4) = str_to_float(data)

                    End Select

                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    name = reader.Name
                    Select Case name

                        ' Closing a section clears it, so B or D tags that follow outside a
                        ' section are ignored.
                        Case "鉄骨部材", "ベースプレート", "アンカーボルト", "根巻き柱"

                            section = 0

                        ' Only a Record end tag returns 1. An exception other than an XML error
                        ' returns 0, and that record is not written.
                        Case "Record"
                            base_n_201 = 1
                            Exit Function

                    End Select


                End If

            Loop
        Catch ex As XmlException
            Throw
        Catch
            base_n_201 = 0
            Exit Function
        End Try


        ' Reached when the input ends before the Record closes, so that record is dropped.
        base_n_201 = 0


    End Function

    ''' <summary>
    ''' Sets datsize here, so base_n_170 uses 233 whatever value another reader left in it.
    ''' </summary>
    Private Sub ext_def()

        counter = 0
        current = 0
        mode = 0
        t_count = 0
        datsize = DATA_BYTE
        datsize_old = DATA_BYTE_OLD

        bar_n(0) = 10
        bar_n(1) = 13
        bar_n(2) = 16
        bar_n(3) = 19
        bar_n(4) = 22
        bar_n(5) = 25
        bar_n(6) = 29
        bar_n(7) = 32
        bar_n(8) = 35
        bar_n(9) = 38
        bar_n(10) = 41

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

        bar_mat(0) = "SD295"
        bar_mat(1) = "SD345"
        bar_mat(2) = "SD390"

    End Sub

    ''' <summary>
    ''' Opens and closes the file for every record. The title goes through title_fil at (n - 1) *
    ''' datsize + 1, then datf, dati and resf are written in that order, each FilePut continuing
    ''' from the current position.
    ''' </summary>
    Private Function base_n_170(ByVal datf() As Single,
                                ByVal dati() As Integer,
                                ByVal resf() As Single,
                                ByVal title As String,
                                ByVal n As Integer,
                                Optional ByVal flag As Integer = 0) As Integer

        Dim i As Integer
        Dim cntr As Short


        FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

        Call title_fil(title, 0, (n - 1) * datsize + 1)

        For i = 0 To Dn
            FilePut(1, datf(i))
        Next

        For i = 0 To Sn
            ' Each Integer is narrowed to a 2-byte Short, and a value outside -32768 to 32767
            ' throws OverflowException.
            cntr = dati(i)
            FilePut(1, cntr)
        Next

        ' resf is written as base_n_init left it, because no tag in base_n_201 writes to it.
        For i = 0 To Rn
            FilePut(1, resf(i))
        Next

        ' A zero Short ends each record's field block.
        cntr = 0
        FilePut(1, cntr)
        FileClose(1)

        base_n_170 = 1

    End Function

    ''' <summary>
    ''' Public by default because it has no access modifier. Besides zeroing, it sets datf(6) = 235,
    ''' datf(7) = 235 (replaced by F in the bolt section), datf(8) = 60 and datf(9) = 21, as well as
    ''' dati(6) = 100, dati(7) = 4 and dati(9) = 1.
    ''' </summary>
    Sub base_n_init(ByRef datf() As Single,
                    ByRef dati() As Integer,
                    ByRef resf() As Single,
                    ByRef title As String)

        Dim i As Integer

        For i = 0 To Dn
            datf(i) = 0
        Next

        datf(8) = 60
        datf(6) = 235
        datf(7) = 235
        datf(9) = 21

        For i = 0 To Sn
            dati(i) = 0
        Next

        dati(6) = 100
        dati(7) = 4
        dati(9) = 1

        For i = 0 To Rn
            resf(i) = 0
        Next

        title = ""

    End Sub

End Class
