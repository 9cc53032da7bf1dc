''' <summary>
''' The rules of the shared module that every conversion rests on.
''' </summary>
Public Class RC6ModTests

    ''' <summary>
    ''' Eleven bar sizes, so D10 is index 0 and D41 is index 10; each call below passes 11 or fewer
    ''' as the count of usable entries.
    ''' </summary>
    Private ReadOnly Sizes() As String = {"D10", "D13", "D16", "D19", "D22", "D25", "D29", "D32", "D35", "D38", "D41"}
    ''' <summary>
    ''' Entries are six characters wide, with single sizes right-aligned by three spaces, so lookups
    ''' must match "D13" against "   D13".
    ''' </summary>
    Private ReadOnly Pairs() As String = {"   D10", "D10D13", "   D13", "D13D16", "   D16", "D16D19", "   D19", "   D22", "   D25"}

    <Fact>
    Public Sub MainBarsGiveCountsAndBarIndex()
        ' Each out value starts at 9, so every assert proves the call wrote it, including the 0
        ' given for a missing second count.
        Dim cnt1 As Integer = 9, cnt2 As Integer = 9, idx As Integer = 9

        ' "4/2" gives the two counts 4 and 2, and D25 is found at index 5 of Sizes.
        RC6Mod.get_bar_data1("4/2-D25", Sizes, 11, cnt1, cnt2, idx)
        Assert.Equal({4, 2, 5}, {cnt1, cnt2, idx})
        ' The count form of n reaches the last entry, the index form stops at n.
        RC6Mod.get_bar_data1("6-D41", Sizes, 11, cnt1, cnt2, idx)
        Assert.Equal({6, 0, 10}, {cnt1, cnt2, idx})
        RC6Mod.get_bar_data1("3-D41", Sizes, 9, cnt1, cnt2, idx)
        Assert.Equal({3, 0, 10}, {cnt1, cnt2, idx})
        ' D51 is not in Sizes, yet the expected index is still 10.
        RC6Mod.get_bar_data1("8-D51", Sizes, 10, cnt1, cnt2, idx)
        Assert.Equal({8, 0, 10}, {cnt1, cnt2, idx})
    End Sub

    <Fact>
    Public Sub HoopsGiveCountBarAndPitch()
        ' Seeded with 9, as above, so defaults such as the count of 2 are shown to be written.
        Dim cnt As Integer = 9, idx As Integer = 9, pitch As Integer = 9

        ' Count 2 before the dash, D13 at index 1, and the pitch after the @.
        RC6Mod.get_bar_data2("2-D13@100", Sizes, 11, cnt, idx, pitch)
        Assert.Equal({2, 1, 100}, {cnt, idx, pitch})
        ' With no count before the size, the expected count is 2.
        RC6Mod.get_bar_data2("D10@200", Sizes, 11, cnt, idx, pitch)
        Assert.Equal({2, 0, 200}, {cnt, idx, pitch})
        ' Wall bar pairs are padded with spaces in kei.
        RC6Mod.get_bar_data2("D13@150", Pairs, 9, cnt, idx, pitch)
        Assert.Equal({2, 2, 150}, {cnt, idx, pitch})
        ' D10D13 is the second entry of Pairs, index 1, within the first 8 entries.
        RC6Mod.get_bar_data2("D10D13@125", Pairs, 8, cnt, idx, pitch)
        Assert.Equal({2, 1, 125}, {cnt, idx, pitch})
    End Sub

    <Fact>
    Public Sub ConcreteGivesStrengthAndSpecialMaterial()
        Dim mat As Integer = 9, fc As Single = 9
        ' Shared state read by get_concrete_data: the strength in use is 21 and the material code
        ' starts at 0.
        RC6Mod.con_use = 21
        RC6Mod.con_mat = 0

        ' The prefix is accepted as "Fc" or "FC", or left out as in "30"; a strength other than 21
        ' gives material 1.
        RC6Mod.get_concrete_data("Fc24", mat, fc)
        Assert.Equal({24.0!, 1}, {fc, mat})
        RC6Mod.get_concrete_data("FC21", mat, fc)
        Assert.Equal({21.0!, 0}, {fc, mat})
        RC6Mod.get_concrete_data("30", mat, fc)
        Assert.Equal({30.0!, 1}, {fc, mat})
        ' A name with no number gives 21, the same value as con_use, and material 0.
        RC6Mod.get_concrete_data("普通", mat, fc)
        Assert.Equal({21.0!, 0}, {fc, mat})
    End Sub

    <Fact>
    Public Sub SteelGivesShapeCodeAndSizes()
        Dim num As Integer, cnt As Integer
        Dim dat() As Single = {9, 9, 9, 9, 9, 9, 9, 9}

        ' stl_def must run before any get_stl_memb lookup.
        RC6Mod.stl_def()
        ' An H shape gives code 0 and four sizes; the unused slots of dat are set to 0 over the
        ' seeded 9s.
        RC6Mod.get_stl_memb("H-400x200x8x13", num, cnt, dat, 0)
        Assert.Equal({0, 4}, {num, cnt})
        Assert.Equal({400.0!, 200, 8, 13, 0, 0, 0, 0}, dat)
        RC6Mod.get_stl_memb("□-300x300x12", num, cnt, dat, 1)
        Assert.Equal({2, 3}, {num, cnt})
        Assert.Equal({300.0!, 300, 12, 0, 0, 0, 0, 0}, dat)
        ' Cold-formed tubes are known only after stl_def_add.
        RC6Mod.get_stl_memb("BCR-300x300x12", num, cnt, dat, 0)
        Assert.Equal(-1, num)
        RC6Mod.stl_def_add()
        RC6Mod.get_stl_memb("BCR-300x300x12", num, cnt, dat, 0)
        Assert.Equal(13, num)
        ' An unknown shape letter gives -1.
        RC6Mod.get_stl_memb("Z-100x100", num, cnt, dat, 0)
        Assert.Equal(-1, num)
    End Sub

    <Fact>
    Public Sub KeiAllGivesTheGradeOfEachBarSize()
        ' Eleven entries, one for each size in Sizes.
        Dim kei_mat(10) As Integer
        ' Grade names are matched against bar_m_c, and the position of the match is the value
        ' stored.
        RC6Mod.bar_m_c(0) = "SD295"
        RC6Mod.bar_m_c(1) = "SD345"
        RC6Mod.bar_m_c(2) = "SD390"
        RC6Mod.XmlFileName = Scratch("kei.xml")

        ' A KEI_ALL inside a Record is not the run's; unknown and missing names give 0.
        File.WriteAllText(RC6Mod.XmlFileName, "<Data><Record><KEI_ALL>SD390,SD390</KEI_ALL></Record>" & _
                          "<KEI_ALL>SD345, SD390,SD490,SD295</KEI_ALL></Data>")
        ' SD345 is entry 1 and " SD390" is trimmed to entry 2; SD490 matches no name, and SD295 is
        ' entry 0, so both give 0, as do the sizes with no grade listed.
        RC6Mod.get_kei_mat(kei_mat)
        Assert.Equal({1, 2, 0, 0, 0, 0, 0, 0, 0, 0, 0}, kei_mat)

        File.WriteAllText(RC6Mod.XmlFileName, "<Data><Record><Name>G1</Name></Record></Data>")
        ' With no KEI_ALL at all, every entry is reset to 0 over the values from the last call.
        RC6Mod.get_kei_mat(kei_mat)
        Assert.Equal(New Integer(10) {}, kei_mat)
    End Sub

    <Fact>
    Public Sub TitlesAndNamesAreCutAndPaddedInShiftJis()
        Dim data() As Byte = Run(".R02", <Data><Record><Name><%= "A" & StrDup(30, "梁"c) %></Name>
                                                  <Place Name="左端柱端"/></Record></Data>)

        ' One record of 579 bytes, with byte 0 ahead of the title field.
        Assert.Equal(579, data.Length)
        Assert.Equal(0, data(0))
        ' 49 bytes of text: the 25th 梁 would be cut in half, so a space takes its first byte.
        Assert.Equal("A" & StrDup(24, "梁"c) & " ", Sjis(data, 1, 50))
        ' The names of the two ends follow their flag bytes at 519 and 524.
        Assert.Equal("左端", Sjis(data, 520, 4))
        ' Only one Place is given, so the second end's four bytes are spaces.
        Assert.Equal(Space(4), Sjis(data, 525, 4))
    End Sub

    <Fact>
    Public Sub WriteDataCopiesTheCountedRecordsOnly()
        Dim data_file As String = Scratch("data.R02")
        RC6Mod.FilWrk = Scratch("data.wrk")
        File.WriteAllBytes(RC6Mod.FilWrk, {1, 2, 3, 4, 5, 6})
        File.WriteAllBytes(data_file, {9, 9, 9, 9, 9, 9, 9, 9})
        ' Two bytes per record, so write_data copies counter times datsize bytes from the work
        ' file.
        RC6Mod.datsize = 2

        RC6Mod.counter = 0
        ' With counter 0 the data file is left as it was.
        RC6Mod.write_data(data_file, 0)
        Assert.Equal(New Byte() {9, 9, 9, 9, 9, 9, 9, 9}, File.ReadAllBytes(data_file))

        RC6Mod.counter = 2
        RC6Mod.write_data(data_file, 0)
        ' Four of the six work bytes replace all eight old bytes.
        Assert.Equal(New Byte() {1, 2, 3, 4}, File.ReadAllBytes(data_file))
    End Sub

    <Fact>
    Public Sub WorkFilesOfTheFamiliesDiffer()
        Dim beam As String

        ' RC_S picks the family, and get_file_name sets FilWrk and FilTmp from it and job_id.
        RC6Mod.RC_S = 0
        RC6Mod.job_id = 2
        RC6Mod.get_file_name()
        beam = RC6Mod.FilWrk
        RC6Mod.RC_S = 2
        RC6Mod.get_file_name()

        Assert.NotEqual(beam, RC6Mod.FilWrk)
        Assert.NotEqual(RC6Mod.FilTmp, RC6Mod.FilWrk)
        ' The work file lives directly in the system temp folder.
        Assert.Equal(Path.GetTempPath(), Path.GetDirectoryName(RC6Mod.FilWrk) & Path.DirectorySeparatorChar)
    End Sub

End Class
