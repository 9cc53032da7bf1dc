''' <summary>
''' One conversion for each extension, run as Sub Main runs it. Each export holds two records: the
''' first sets an element that the second omits, so the second shows that element's default. The
''' offsets are those of the second record (r), counted from its start.
''' </summary>
Public Class ConversionTests

    ''' <summary>
    ''' Converts xml into a data file of extension ext and checks that both records were written,
    ''' size bytes each, and the second one's title.
    ''' </summary>
    Private Function Convert(ByVal ext As String, ByVal size As Integer, ByVal xml As XElement) As Byte()
        Dim data() As Byte = Run(ext, xml)
        Assert.Equal(2 * size, data.Length)
        Assert.Equal("二番目", Title(data, size))
        Return data
    End Function

    <Fact>
    Public Sub R02_Beam()
        Const r As Integer = 579
        Dim b() As Byte = Convert(".R02", r, <Data>
            <Record><Name>G1</Name><スタラップ筋材料 かぶり厚="50"/></Record>
            <Record><Name>二番目</Name><コンクリート材料>Fc24</コンクリート材料>
                <Place Name="左端"><B>400</B><上端主筋>4/2-D25</上端主筋></Place>
                <Place Name="中央"/><Place Name="右端"><D>800</D></Place></Record></Data>)

        ' Left B, right D, concrete, default cover.
        Assert.Equal(New Single() {400, 800, 24, 40}, {F(b, r + 51), F(b, r + 135), F(b, r + 431), F(b, r + 423)})
        Assert.Equal({4, 2, 5}, {S(b, r + 435), S(b, r + 437), S(b, r + 513)})
    End Sub

    <Fact>
    Public Sub R03_Column()
        Const r As Integer = 477
        Dim b() As Byte = Convert(".R03", r, <Data>
            <Record><Name>C1</Name><フープ筋材料 かぶり厚="50"/></Record>
            <Record><Name>二番目</Name>
                <Place Name="Y"><B>600</B><主筋>12-D25</主筋><HOOP>2-D13@150</HOOP></Place></Record></Data>)

        ' Y's B, default cover; Y's bar count, the bar, Y's hoop pitch.
        Assert.Equal(New Single() {600, 40}, {F(b, r + 187), F(b, r + 123)})
        Assert.Equal({12, 5, 150}, {S(b, r + 423), S(b, r + 457), S(b, r + 427)})
    End Sub

    <Fact>
    Public Sub R08_ShearWall()
        Const r As Integer = 245
        Dim b() As Byte = Convert(".R08", r, <Data>
            <Record><Name>W1</Name><割増率>2</割増率></Record>
            <Record><Name>二番目</Name><壁筋>D10D13@200</壁筋>
                <右の柱><HOOP>2-D13@150</HOOP></右の柱><横筋><配筋>4-D16</配筋></横筋></Record></Data>)

        ' Wall bars, the right column's hoop, the horizontal bars.
        Assert.Equal({1, 200, 2, 1, 150, 4, 2},
                     {S(b, r + 191), S(b, r + 193), S(b, r + 213), S(b, r + 215), S(b, r + 217), S(b, r + 199), S(b, r + 201)})
        Assert.Equal(1.5!, F(b, r + 95))
    End Sub

    <Fact>
    Public Sub R10_Footing()
        Const r As Integer = 387
        Dim b() As Byte = Convert(".R10", r, <Data>
            <Record><Name>F1</Name><dt>100</dt></Record>
            <Record><Name>二番目</Name><Lx>2400</Lx><設計配筋-X>8-D19</設計配筋-X>
                <コンクリート材料 γ="23">Fc30</コンクリート材料></Record></Data>)

        ' Lx, concrete and its γ, default dt; X bars and the packed bar sizes (D19 in X, D13 in Y).
        Assert.Equal(New Single() {2400, 30, 23, 80}, {F(b, r + 59), F(b, r + 119), F(b, r + 123), F(b, r + 83)})
        Assert.Equal({8, 103}, {S(b, r + 343), S(b, r + 373)})
    End Sub

    <Fact>
    Public Sub R12_PileFooting()
        Const r As Integer = 369
        Dim b() As Byte = Convert(".R12", r, <Data>
            <Record><Name>P1</Name><dt>100</dt></Record>
            <Record><Name>二番目</Name><杭本数 ID="3"/><杭径>1200</杭径><設計配筋-Y>6-D16</設計配筋-Y></Record></Data>)

        Assert.Equal(New Single() {1200, 80}, {F(b, r + 51), F(b, r + 99)})
        Assert.Equal({3, 6, 201}, {S(b, r + 357), S(b, r + 325), S(b, r + 353)})
    End Sub

    <Fact>
    Public Sub R18_Joint()
        Const r As Integer = 321
        Dim b() As Byte = Convert(".R18", r, <Data>
            <Record><Name>J1</Name><左の梁><dt>70</dt></左の梁></Record>
            <Record><Name>二番目</Name><右の梁><B>350</B><上端主筋>5-D29</上端主筋></右の梁>
                <上の柱><H>3500</H></上の柱></Record></Data>)

        ' Right beam's B, upper column's H, left beam's default dt; right beam's bars.
        Assert.Equal(New Single() {350, 3500, 60}, {F(b, r + 63), F(b, r + 127), F(b, r + 59)})
        Assert.Equal({5, 6}, {S(b, r + 267), S(b, r + 281)})
    End Sub

    <Fact>
    Public Sub R19_BeamEndsAndCentre()
        Const r As Integer = 475
        Dim b() As Byte = Convert(".R19", r, <Data>
            <Record><Name>B1</Name><コンクリート材料>Fc30</コンクリート材料></Record>
            <Record><Name>二番目</Name><B>300</B><端部上端主筋>3-D19</端部上端主筋><中央ST>2-D13@200</中央ST></Record></Data>)

        ' B, default concrete; end bars and their size, centre stirrups and their size.
        Assert.Equal(New Single() {300, 21}, {F(b, r + 59), F(b, r + 55)})
        Assert.Equal({3, 3, 2, 200, 1}, {S(b, r + 123), S(b, r + 121), S(b, r + 143), S(b, r + 145), S(b, r + 119)})
    End Sub

    <Fact>
    Public Sub S05_SteelBeam()
        Const r As Integer = 535
        Dim b() As Byte = Convert(".S05", r, <Data>
            <Record><Name>S1</Name><ウェブの有効率-端部>0.8</ウェブの有効率-端部></Record>
            <Record><Name>二番目</Name><継手部の断面欠損 穴径="24">M20</継手部の断面欠損>
                <Place Name="右端"><部材>BH-500x200x9x16</部材><ML>120</ML></Place></Record></Data>)

        ' Right end's depth and ML, hole diameter, default web ratio; shape, size count, bolt.
        Assert.Equal(New Single() {500, 120, 24, 1}, {F(b, r + 179), F(b, r + 83), F(b, r + 435), F(b, r + 107)})
        Assert.Equal({1, 4, 1}, {S(b, r + 443), S(b, r + 449), S(b, r + 479)})
    End Sub

    <Fact>
    Public Sub S06_CompositeBeam()
        Const r As Integer = 481
        Dim b() As Byte = Convert(".S06", r, <Data>
            <Record><Name>S1</Name><必要スタッド本数>2-19φ</必要スタッド本数></Record>
            <Record><Name>二番目</Name><Place Name="中央"><部材>BH-600x200x11x17</部材></Place>
                <鉄筋>4-D13</鉄筋><コンクリート材料>Fc24</コンクリート材料></Record></Data>)

        ' The first record's studs: count and diameter.
        Assert.Equal({2, 19}, {S(b, 469), S(b, 465)})
        ' Centre depth, concrete; shape, size count, bars, bar size, default stud diameter.
        Assert.Equal(New Single() {600, 24}, {F(b, r + 151), F(b, r + 115)})
        Assert.Equal({1, 4, 4, 1, 16}, {S(b, r + 441), S(b, r + 447), S(b, r + 463), S(b, r + 461), S(b, r + 465)})
    End Sub

    <Fact>
    Public Sub S07_SteelColumn()
        Const r As Integer = 451
        Dim b() As Byte = Convert(".S07", r, <Data>
            <Record><Name>S1</Name><ウェブの有効率>0.7</ウェブの有効率></Record>
            <Record><Name>二番目</Name><鉄骨材料 ID="1">STKR490</鉄骨材料>
                <Place Name="X"><部材 Status="1">BCR-300x300x12</部材><NL>500</NL></Place>
                <Place Name="Y"><NL>400</NL></Place></Record></Data>)

        ' Sizes, X's and Y's NL, default web ratio; shape, status, size count, material.
        Assert.Equal(New Single() {300, 12, 500, 400, 1}, {F(b, r + 139), F(b, r + 147), F(b, r + 63), F(b, r + 67), F(b, r + 135)})
        Assert.Equal({4, 0, 3, 2}, {S(b, r + 387), S(b, r + 389), S(b, r + 393), S(b, r + 409)})
    End Sub

    <Fact>
    Public Sub S08_ColumnBasePlate()
        Const r As Integer = 269
        Dim b() As Byte = Convert(".S08", r, <Data>
            <Record><Name>S1</Name><ベースプレート><F>325</F></ベースプレート></Record>
            <Record><Name>二番目</Name><柱断面>□-350x350x12</柱断面>
                <アンカーボルト><径>24</径><F>400</F></アンカーボルト><コンクリート><材料>Fc24</材料></コンクリート></Record></Data>)

        ' Bolt F, concrete, default plate F; column sizes, bolt diameter.
        Assert.Equal(New Single() {400, 24, 235}, {F(b, r + 51), F(b, r + 59), F(b, r + 55)})
        Assert.Equal({350, 12, 24}, {S(b, r + 257), S(b, r + 261), S(b, r + 189)})
    End Sub

    <Fact>
    Public Sub S13_EncasedColumnBase()
        Const r As Integer = 233
        Dim b() As Byte = Convert(".S13", r, <Data>
            <Record><Name>S1</Name><アンカーボルト><F>325</F></アンカーボルト></Record>
            <Record><Name>二番目</Name><鉄骨部材><B>200</B></鉄骨部材>
                <根巻き柱><B>700</B><主筋>12-D25</主筋><HOOP>2-D13@150</HOOP><主筋材料>SD390</主筋材料></根巻き柱></Record></Data>)

        ' Encasing B, default bolt F; steel B, bars and size, hoop size and pitch, bar grade.
        Assert.Equal(New Single() {700, 235}, {F(b, r + 51), F(b, r + 79)})
        Assert.Equal({200, 12, 5, 1, 150, 2}, {S(b, r + 111), S(b, r + 121), S(b, r + 125), S(b, r + 127), S(b, r + 123), S(b, r + 129)})
    End Sub

    <Fact>
    Public Sub S14_SteelJoint()
        Const r As Integer = 239
        Dim b() As Byte = Convert(".S14", r, <Data>
            <Record><Name>S1</Name><上の柱 Status="1"><部材>□-400x400x19</部材></上の柱></Record>
            <Record><Name>二番目</Name><右の梁 Status="1"><部材>H-500x200x10x16</部材></右の梁>
                <上の柱 Status="0"><部材>□-400x400x19</部材></上の柱>
                <下の柱><鉄骨材料 ID="2"/><部材>□-400x400x22</部材><NL>900</NL></下の柱></Record></Data>)

        ' Right beam's depth, lower column's thickness and NL; the upper column is off.
        Assert.Equal(New Single() {500, 22, 900, 0}, {F(b, r + 111), F(b, r + 139), F(b, r + 51), F(b, r + 147)})
        Assert.Equal({1, 1, 0, 2}, {S(b, r + 217), S(b, r + 219), S(b, r + 221), S(b, r + 205)})
    End Sub

    <Fact>
    Public Sub S15_EmbeddedColumnBase()
        Const r As Integer = 283
        Dim b() As Byte = Convert(".S15", r, <Data>
            <Record><Name>S1</Name><アンカーボルト><F>325</F></アンカーボルト></Record>
            <Record><Name>二番目</Name><鉄骨柱><部材>BCP-400x400x16</部材></鉄骨柱>
                <コンクリート柱><種別 ID="1"/><HOOP>2-D13@150</HOOP><コンクリート材料>Fc30</コンクリート材料></コンクリート柱></Record></Data>)

        ' Steel size, concrete; shape, size count, kind, hoop size and pitch, default bolt F.
        Assert.Equal(New Single() {400, 30}, {F(b, r + 131), F(b, r + 67)})
        Assert.Equal({5, 3, 1, 1, 150, 235}, {S(b, r + 271), S(b, r + 277), S(b, r + 257), S(b, r + 261), S(b, r + 255), S(b, r + 253)})
    End Sub

    <Fact>
    Public Sub P01_SrcBeam()
        Const r As Integer = 1031
        Dim b() As Byte = Convert(".P01", r, <Data>
            <Record><Name>S1</Name><スタラップ筋材料 かぶり厚="50"/></Record>
            <Record><Name>二番目</Name><短期rQdの計算 Method="1" n="0.5"/>
                <Place Name="左端"><B>450</B><上端主筋>5-D29</上端主筋><鉄骨>BH-600x200x11x17</鉄骨></Place>
                <Place Name="中央"><ST>2-D13@150</ST></Place><Place Name="右端"><D>900</D></Place></Record></Data>)

        ' Left B, left steel depth, right D, n raised to 1, default cover.
        Assert.Equal(New Single() {450, 600, 900, 1, 40}, {F(b, r + 99), F(b, r + 219), F(b, r + 183), F(b, r + 87), F(b, r + 91)})
        ' Left bars and size, left shape and size count, centre pitch and stirrup size.
        Assert.Equal({5, 6, 1, 4, 150, 1}, {S(b, r + 895), S(b, r + 973), S(b, r + 931), S(b, r + 937), S(b, r + 917), S(b, r + 975)})
        Assert.Equal("左  ", Sjis(b, r + 1022, 4))
    End Sub

    <Fact>
    Public Sub P02_SrcColumn()
        Const r As Integer = 649
        Dim b() As Byte = Convert(".P02", r, <Data>
            <Record><Name>S1</Name><フープ筋材料 かぶり厚="50"/></Record>
            <Record><Name>二番目</Name>
                <Place Name="Y"><B>800</B><主筋>10-D25</主筋><HOOP>2-D13@150</HOOP><鉄骨 ID="0">H-500x300x12x22</鉄骨></Place></Record></Data>)

        ' Y's B and steel depth, default cover.
        Assert.Equal(New Single() {800, 500, 40}, {F(b, r + 147), F(b, r + 235), F(b, r + 83)})
        ' Y's bars and size, hoop pitch and size, steel size count; no steel in X.
        Assert.Equal({10, 5, 150, 1, 4, 4}, {S(b, r + 567), S(b, r + 603), S(b, r + 571), S(b, r + 605), S(b, r + 585), S(b, r + 599)})
    End Sub

    <Fact>
    Public Sub P03_SrcColumnBase()
        Const r As Integer = 649
        Dim b() As Byte = Convert(".P03", r, <Data>
            <Record><Name>S1</Name><フープ筋径 かぶり厚="50" ID="1"/></Record>
            <Record><Name>二番目</Name><Place Name="X"><B>700</B><主筋>12-D25</主筋></Place>
                <アンカーボルト><材料 ID="2"/><径>30</径><本数-X>4</本数-X></アンカーボルト>
                <せん断補強用縦筋><径>D16</径><本数-Y>6</本数-Y></せん断補強用縦筋></Record></Data>)

        Assert.Equal(New Single() {700, 40}, {F(b, r + 91), F(b, r + 83)})
        ' X's bars, the shear bars' size, the bolts' material, diameter and X count, the shear bars' Y count.
        Assert.Equal({12, 2, 2, 30, 4, 6}, {S(b, r + 555), S(b, r + 603), S(b, r + 611), S(b, r + 609), S(b, r + 557), S(b, r + 571)})
    End Sub

    <Fact>
    Public Sub P04_SrcColumnBaseEmbedded()
        Const r As Integer = 681
        Dim b() As Byte = Convert(".P04", r, <Data>
            <Record><Name>S1</Name><アンカーボルト><径>24</径></アンカーボルト></Record>
            <Record><Name>二番目</Name><Place Name="X"><主筋>8-D25</主筋><HOOP>2-D16@100</HOOP></Place>
                <Place Name="Y"><B>600</B><種別 ID="2"/></Place>
                <アンカーボルト><本数-Y>5</本数-Y></アンカーボルト><埋込み長さ>500</埋込み長さ></Record></Data>)

        Assert.Equal(New Single() {600, 500}, {F(b, r + 147), F(b, r + 79)})
        ' X's bars and size, hoop size and X's pitch, Y's kind, bolts in Y, default bolt diameter.
        Assert.Equal({8, 5, 2, 100, 2, 5, 20}, {S(b, r + 587), S(b, r + 635), S(b, r + 637), S(b, r + 591), S(b, r + 605), S(b, r + 601), S(b, r + 641)})
    End Sub

    <Fact>
    Public Sub P05_SrcJoint()
        Const r As Integer = 321
        Dim b() As Byte = Convert(".P05", r, <Data>
            <Record><Name>S1</Name><柱><dt>80</dt></柱></Record>
            <Record><Name>二番目</Name><形状 上の柱="0" 左の梁="1" 右の梁="1"/>
                <柱><B>600</B><HOOP>2-D13@100</HOOP><鉄骨>□-400x400x19</鉄骨></柱>
                <梁 Status="1"><Mm-右>55</Mm-右></梁><コンクリート材料>Fc30</コンクリート材料></Record></Data>)

        ' Column B and steel width, beam's right Mm, concrete, default column dt.
        Assert.Equal(New Single() {600, 400, 55, 30, 60}, {F(b, r + 91), F(b, r + 147), F(b, r + 79), F(b, r + 87), F(b, r + 99)})
        ' No upper column, hoop size and pitch, column shape and size count, beam on, special concrete.
        Assert.Equal({0, 1, 100, 2, 3, 1, 1}, {S(b, r + 275), S(b, r + 283), S(b, r + 251), S(b, r + 263), S(b, r + 267), S(b, r + 287), S(b, r + 285)})
    End Sub

    <Fact>
    Public Sub P06_SrcShearWall()
        Const r As Integer = 413
        Dim b() As Byte = Convert(".P06", r, <Data>
            <Record><Name>S1</Name><コンクリート材料>Fc30</コンクリート材料></Record>
            <Record><Name>二番目</Name><t>180</t><壁筋>D13D16@200</壁筋>
                <左の柱><HOOP>2-D13@100</HOOP><鉄骨>H-300x300x10x15</鉄骨></左の柱>
                <開口補強筋-縦><鉄筋>2-D16</鉄筋></開口補強筋-縦><内蔵鉄板><t>9</t></内蔵鉄板></Record></Data>)

        ' Wall t, left column's steel, plate t, default concrete.
        Assert.Equal(New Single() {180, 300, 300, 10, 15, 9, 21},
                     {F(b, r + 51), F(b, r + 135), F(b, r + 139), F(b, r + 143), F(b, r + 147), F(b, r + 119), F(b, r + 123)})
        ' Wall bars, left column's hoop, vertical opening bars.
        Assert.Equal({3, 200, 1, 100, 2, 2}, {S(b, r + 331), S(b, r + 333), S(b, r + 349), S(b, r + 351), S(b, r + 335), S(b, r + 337)})
    End Sub

    <Fact>
    Public Sub P11_RcBeamOpening()
        Const r As Integer = 443
        Dim b() As Byte = Convert(".P11", r, <Data>
            <Record><Name>S1</Name><dt>80</dt></Record>
            <Record><Name>二番目</Name><左端配筋>4/2-D25</左端配筋><ワイヤメッシュ筋>6-150</ワイヤメッシュ筋>
                <コンクリート材料>Fc27</コンクリート材料></Record></Data>)

        ' Mesh size and pitch, concrete, default dt.
        Assert.Equal(New Single() {6, 150, 27, 60}, {F(b, r + 79), F(b, r + 83), F(b, r + 91), F(b, r + 71)})
        ' Left bars in two layers and their size, the mesh's code and flag.
        Assert.Equal({4, 2, 5, 2, 1}, {S(b, r + 133), S(b, r + 135), S(b, r + 131), S(b, r + 163), S(b, r + 161)})
    End Sub

    <Fact>
    Public Sub P12_SrcBeamOpening()
        Const r As Integer = 573
        Dim b() As Byte = Convert(".P12", r, <Data>
            <Record><Name>S1</Name><α>2</α></Record>
            <Record><Name>二番目</Name><鉄骨形状-端部>H-600x200x11x17</鉄骨形状-端部>
                <鉄骨材料-中央>SN490</鉄骨材料-中央><右端配筋>3-D19</右端配筋></Record></Data>)

        ' The end steel's four sizes and the empty fifth, default α.
        Assert.Equal(New Single() {600, 200, 11, 17, 0, 1},
                     {F(b, r + 99), F(b, r + 103), F(b, r + 107), F(b, r + 111), F(b, r + 115), F(b, r + 75)})
        ' Centre steel grade, right bars and size, default dati(21).
        Assert.Equal({3, 3, 3, 1}, {S(b, r + 211), S(b, r + 177), S(b, r + 171), S(b, r + 213)})
    End Sub

    <Fact>
    Public Sub ExportCutOffWritesNothingAndLeavesTheDataFile()
        Dim data_file As String = Scratch("kept.P04")
        File.WriteAllBytes(data_file, {1, 2, 3})
        RC6Mod.XmlFileName = Scratch("ToChart.Xml")
        File.WriteAllText(RC6Mod.XmlFileName, "<Data><Record><Name>B1</Name></Record><Record><Name>B2</Name><B>60")

        ToChart.ReadXml(data_file)

        Assert.Equal(0, RC6Mod.counter)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(data_file))
        Assert.False(File.Exists(RC6Mod.FilWrk))
    End Sub

    <Fact>
    Public Sub RecordThatOverflowsLeavesNoFileOpen()
        Assert.Empty(Run(".R03", <Data><Record><Name>C1</Name><Place Name="X"><主筋>40000-D25</主筋></Place></Record></Data>))

        Assert.Equal(477, Run(".R03", <Data><Record><Name>C1</Name></Record></Data>).Length)
    End Sub

    <Fact>
    Public Sub UnknownExtensionWritesNothing()
        Dim b() As Byte = Run(".R04", <Data><Record><Name>C1</Name></Record></Data>)

        Assert.Empty(b)
        Assert.Empty(Directory.GetFiles(Path.GetTempPath(), "ToChart*.wrk"))
    End Sub

    <Fact>
    Public Sub KeiAllReachesEveryRecord()
        Dim b() As Byte = Run(".R03", <Data><KEI_ALL>SD390,SD345,SD295</KEI_ALL>
                                          <Record><Name>C1</Name></Record><Record><Name>C2</Name></Record></Data>)

        Assert.Equal({2, 1, 0}, {S(b, 435), S(b, 437), S(b, 439)})
        Assert.Equal({2, 1, 0}, {S(b, 477 + 435), S(b, 477 + 437), S(b, 477 + 439)})
    End Sub

End Class
