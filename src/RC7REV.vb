''' <summary>
''' Reads each Record element of the XML file XmlFileName, parses its child elements into fixed
''' slots of real, integer, result and extra arrays, and writes each parsed record as a fixed-size
''' binary block to the work file FilWrk. CBase_s and CBase_u follow the same flow with different
''' element sets and array layouts. In each class, the *_200 method calls ext_def first, because it
''' sets the shared datsize stride and helper tables that parsing and writing rely on. Then, for
''' every Record, it calls *_init, *_201 and *_170 in that order. File number 1 is opened and closed
''' once per record.
''' </summary>
Public Class CBase_s

	''' <summary>
	''' Dn, Sn and Rn are upper bounds, so the arrays hold 13, 19 and 30 elements. The *Old values
	''' mark where the older layout ends, which base_s_170 writes first.
	''' </summary>
	Const Dn As Integer = 12
	Const Sn As Integer = 18
	Const Rn As Integer = 29
	Const DnOld As Integer = 8
	Const SnOld As Integer = 12
	Const RnOld As Integer = 23
	Const MAX_RESF As Integer = 23

	''' <summary>
	''' ext_def copies DATA_BYTE into datsize, the per-record stride. The numeric fields base_s_170
	''' writes after the title take 218 bytes: 43 Singles and 23 Shorts.
	''' </summary>
	Const DATA_BYTE_OLD As Integer = 239
	Const DATA_BYTE As Integer = 269

	' 実行呼び出し用
	' 戻り値：０・・・失敗、１・・・成功
	Public Function base_s_200() As Integer

		Dim strTitle As String
		Dim datf As Single() = New Single(Dn) {}  ' 入力データ（実数）
		Dim dati As Integer() = New Integer(Sn) {}  ' 入力データ（整数）
		Dim resf As Single() = New Single(Rn) {}  ' 結果データ
		Dim addi As Integer() = New Integer(5) {}  ' 追加データ
		Dim counter_total As Integer
		Dim reader As System.Xml.XmlTextReader

		counter_total = 0
		' With no resolver, external DTDs and entities referenced by the XML are never fetched.
		reader = New System.Xml.XmlTextReader(XmlFileName)
		reader.XmlResolver = Nothing

		'// 初期設定（ファイル・日付等）
		ext_def()

		Try
			Do While reader.Read()
				If reader.NodeType = System.Xml.XmlNodeType.Element Then
					If reader.Name = "Record" Then
						'// データ初期化
						base_s_init(datf, dati, resf, addi, strTitle)

						'// データ読み込み
						If base_s_201(datf, dati, resf, addi, strTitle, reader) > 0 Then
							' counter_total is also the 1-based slot number passed to base_s_170.
							' A record that fails to parse is skipped and takes no slot, so later
							' records close the gap.
							counter_total += 1

							'// ファイルに保存
							base_s_170(datf, dati, resf, addi, strTitle, counter_total, 1)
						End If

					End If
				End If
			Loop

		Catch excp As Exception
			' Any exception, including an XmlException rethrown by base_s_201, discards the count
			' and returns 0, even if some records were already written. FileClose releases file 1
			' in case base_s_170 failed while it was open.
			counter_total = 0
			FileClose(1)
		End Try

		reader.Close()

		Return counter_total

	End Function

	' データレコード読み込み
	' 戻り値：０・・・失敗、１・・・成功
	Private Function base_s_201(ByRef datf As Single(), ByRef dati As Integer(), ByRef resf As Single(), ByRef addi As Integer(), ByRef title As String, ByRef reader As System.Xml.XmlTextReader) As Integer

		' flg stays 0 if the input ends before the closing Record tag, so a truncated record is
		' reported as failed.
		Dim flg As Integer
		Dim gNode As String
		Dim i As Integer
		Dim fshapenumber, fshapetype As Integer
		Dim tDatF As Single() = New Single(7) {}
		' section records which group is open. The same text tag (F, t, D, B) is routed to a
		' different slot depending on it and ignored outside its group.
		Dim section As Integer

		Try
			' 0 べーす or その他（コンクリート=4, アンカー=1, プレート=2 リブ=3)
			section = 0
			Do While reader.Read()
				If reader.NodeType = System.Xml.XmlNodeType.Element Then
					' gNode remembers the last start tag, so the text node that follows is
					' attributed to it.
					gNode = reader.Name
					If gNode = "種別" Then
						dati(0) = GetIntAttr(reader, "ID")
					ElseIf gNode = "鉄骨材料" Then
						dati(15) = GetIntAttr(reader, "ID")
					ElseIf gNode = "アンカーボルト" Then
						section = 1
					ElseIf gNode = "ベースプレート" Then
						section = 2
					ElseIf gNode = "リブプレート" Then
						section = 3
					ElseIf gNode = "コンクリート" Then
						section = 4
					ElseIf gNode = "せん断耐力" Then
						dati(12) = GetIntAttr(reader, "Method")
					ElseIf gNode = "終局耐力" Then
						' Method 0 clears dati(13), 1 clears dati(14), and 2 sets dati(14) to 1.
						' For example, Method 1 leaves dati(13) at its init value of 1 and
						' dati(14) at 0. Any other value keeps both defaults.
						fshapenumber = GetIntAttr(reader, "Method")
						If fshapenumber = 0 Then
							dati(13) = 0
						ElseIf fshapenumber = 1 Then
							dati(14) = 0
						ElseIf fshapenumber = 2 Then
							dati(14) = 1
						End If
					End If
				ElseIf reader.NodeType = System.Xml.XmlNodeType.Text Then
					Dim data As String
					data = reader.Value
					If gNode = "Name" Then
						title = data
					ElseIf gNode = "柱断面" Then
						get_stl_memb(data, fshapenumber, fshapetype, tDatF, 1)
						For i = 0 To 3
							' The real-to-Integer conversion rounds to even, so adding 0.001 makes
							' exact halves round up: 12.5 becomes 12.501, which stores 13 rather
							' than 12.
							addi(i) = tDatF(i) + 0.001
						Next
					ElseIf gNode = "径" Then
						' アンカーボルト径
						If section = 1 Then
							dati(3) = str_to_int(data, 0)
						End If
					ElseIf gNode = "F" Then
						If section = 1 Then
							' Both slots keep their init default of 235 when the tag is absent.
							datf(0) = str_to_float(data)
						ElseIf section = 2 Then
							datf(1) = str_to_float(data)
						End If
					ElseIf gNode = "L" Then
						' アンカーボルトの長さ
						If section = 1 Then
							addi(5) = str_to_int(data, 0)
						End If
					ElseIf gNode = "A" Then
						If section = 1 Then
							datf(12) = str_to_float(data)
						End If
					ElseIf gNode = "t" Then
						' UB-1 は厚さ
						If section = 2 Then
							dati(4) = str_to_int(data, 0)
						ElseIf section = 3 Then
							dati(10) = str_to_int(data, 0)
						End If
					ElseIf gNode = "D" Then
						' SR-1 は厚さ
						If section = 2 Then
							dati(5) = str_to_int(data, 0)
							' コンクリートの全幅
						ElseIf section = 4 Then
							datf(8) = str_to_float(data)
						End If
					ElseIf gNode = "B" Then
						' UB-2 は幅
						If section = 2 Then
							dati(6) = str_to_int(data, 0)
							' コンクリートの全せいブ
						ElseIf section = 4 Then
							datf(7) = str_to_float(data)
						End If
					ElseIf gNode = "a" Then
						' UB-3, UB-4 は定着長さ
						If section = 2 Then
							dati(7) = str_to_int(data, 0)
						End If
					ElseIf gNode = "g" Then
						' VR-1 は定着長さ
						If section = 2 Then
							dati(8) = str_to_int(data, 0)
						End If
					ElseIf gNode = "h" Then
						' VR-1 は定着長さ
						If section = 3 Then
							dati(11) = str_to_int(data, 0)
						End If
					ElseIf gNode = "材料" Then
						If section = 4 Then
							get_concrete_data(data, fshapenumber, datf(2))
						End If
					ElseIf gNode = "NL" Then
						' These load tags are read in any section, including outside every group.
						datf(3) = str_to_float(data)
					ElseIf gNode = "NE" Then
						datf(10) = str_to_float(data)
					ElseIf gNode = "MS" Then
						datf(4) = str_to_float(data)
					ElseIf gNode = "QS" Then
						datf(5) = str_to_float(data)
					End If

				ElseIf reader.NodeType = System.Xml.XmlNodeType.EndElement Then
					' 終了タグ
					gNode = reader.Name
					' Closing any of the four groups resets section, so same-named tags after it
					' are ignored.
					If gNode = "アンカーボルト" Or gNode = "ベースプレート" Or gNode = "リブプレート" Or gNode = "コンクリート" Then
						section = 0
					ElseIf gNode = "Record" Then
						' The reader is left on the closing Record tag, so the outer loop's next
						' Read resumes after this record.
						flg = 1
						Exit Do
					End If
				End If
			Loop
		Catch ex As System.Xml.XmlException
			' XML errors abort the whole run through base_s_200. Any other error only fails this
			' record, and the outer loop then skips its remaining nodes until the next Record
			' start tag.
			Throw
		Catch
			flg = 0
		End Try

		Return flg
	End Function

	''' <summary>
	''' Must run before base_s_170, which uses datsize to place each record.
	''' </summary>
	Private Sub ext_def()
		stl_def()
		stl_def_add()
		counter = 0
		current = 0
		mode = 0
		t_count = 0

		datsize = DATA_BYTE
		datsize_old = DATA_BYTE_OLD
	End Sub

	'// 総和法から移植
	Private Function base_s_170(ByVal datf As Single(), ByVal dati As Integer(), ByVal resf As Single(), ByVal addi As Integer(), ByVal title As String, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer
		Dim i As Integer
		Dim dat As Short  ' 短整数（２バイト）のために必要

		FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)

		' Record n starts at byte (n-1)*datsize+1, for example 1 for the first record and 270 for
		' the second.
		Call title_fil(title, 0, (n - 1) * datsize + 1)

		'// 実数データ
		' （実数データ１，結果データ）
		For i = 0 To DnOld  ' 旧形式のコンパチモード
			' Later FilePut calls without a position continue sequentially. The old-layout prefix
			' (datf 0–8, resf 0–23, dati 0–12) comes first, and the newer indices are appended
			' after it.
			FilePut(1, datf(i))
		Next
		For i = 0 To RnOld
			FilePut(1, resf(i))
		Next

		' 整数データ
		For i = 0 To SnOld  ' 旧形式のコンパチモード
			' Narrowing to Short throws on values outside -32768..32767, which base_s_200 turns
			' into a return of 0.
			dat = dati(i)
			FilePut(1, dat)
		Next

		' 実数データ（５・・・以降）
		For i = DnOld + 1 To Dn
			FilePut(1, datf(i))
		Next

		' 結果データ
		For i = RnOld + 1 To Rn
			FilePut(1, resf(i))
		Next

		' 整数データ５
		For i = SnOld + 1 To 15
			dat = dati(i)
			FilePut(1, dat)
		Next

		' 整数データ６
		dat = 100 * dati(18) + 10 * dati(17) + dati(16)
		FilePut(1, dat)

		' 追加データ
		' なし

		' 追加データ2
		For i = 0 To 5
			dat = addi(i)
			FilePut(1, dat)
		Next

		FileClose(1)

		' Always returns 1, so failures surface only as exceptions.
		Return 1

	End Function

	' 初期化処理
	Public Sub base_s_init(ByRef datf As Single(), ByRef dati As Integer(), ByRef resf As Single(), ByRef addi As Integer(), ByRef title As String)
		Dim i As Integer

		' 旧形式データ
		For i = 0 To Dn
			' The defaults are 235 for indices 0–1, 21 for 2, 175 for 6, 2 for 9 and 0 elsewhere.
			' Any tag the record omits keeps these values.
			If i <= 1 Then
				datf(i) = 235
			ElseIf i = 2 Then
				datf(i) = 21
			ElseIf i = 6 Then
				datf(i) = 175
			ElseIf i = 9 Then
				datf(i) = 2
			Else
				datf(i) = 0
			End If
		Next

		For i = 0 To Sn
			' Indices 13, 14 and 16 default to 1, which the 終局耐力 Method and the packed Short
			' depend on.
			If i = 13 Or i = 14 Or i = 16 Then
				dati(i) = 1
			Else
				dati(i) = 0
			End If
		Next

		For i = 0 To Rn
			resf(i) = 0
		Next

		For i = 0 To 5
			addi(i) = 0
		Next

		' タイトル
		title = ""

	End Sub

End Class

''' <summary>
''' Same read–init–parse–write flow as CBase_s, with four different groups and a layout of two real
''' arrays, two integer arrays and results.
''' </summary>
Public Class CBase_u

	Const EPS As Single = 0.001
	Const EPP As Single = 0.0001

	Const Dn1 As Integer = 19
	Const Sn1 As Integer = 11 ' 鉄骨柱関係（種別除く））
	Const Sn2 As Integer = 5 ' 鉄骨柱関係その２）
	Const Rn As Integer = 20

	Const Dn1Old As Integer = 14

	''' <summary>
	''' The numeric fields base_u_170 writes after the title take 232 bytes: 49 Singles and 18
	''' Shorts.
	''' </summary>
	Const DATA_BYTE_OLD As Integer = 253	' 文字列を堕とした時点でのサイズ、、、新旧ファイル
	Const DATA_BYTE As Integer = 283		' 文字列を堕とした時点でのサイズ、、、新旧ファイル

	Const MAX_SHAPE As Integer = 6

	''' <summary>
	''' base_u_201 stores the position of a shape number in this list, so shape 13 becomes 4. A
	''' number that is not listed leaves dati2(0) at 0, which cannot be told apart from shape 0.
	''' </summary>
	Dim DATA_TO_SNUM As Integer() = New Integer() {0, 1, 2, 3, 13, 14, 15}

	' 鉄筋種別
	Const BE_IND As Integer = 5
	Const FB_IND As Integer = 6
	Const BH_IND As Integer = 13
	Const MAX_BAR As Integer = 10
	''' <summary>
	''' bar_n and bar_at are parallel by index over 0..MAX_BAR, and bar_mat holds three entries.
	''' </summary>
	Dim bar_n As Integer()				' 鉄筋呼び
	Dim bar_at As Single()			' 鉄筋断面積
	Dim bar_mat As String()
	Public Sub New()

		ReDim bar_n(MAX_BAR)
		ReDim bar_at(MAX_BAR)
		ReDim bar_mat(2)

	End Sub

	Public Function base_u_200() As Integer

		Dim strTitle As String
		Dim datf1(Dn1) As Single	' 入力データ（実数）
		Dim datf2(7) As Single	' 入力データ（実数）
		Dim dati1(Sn1) As Integer		' 入力データ（整数）
		Dim dati2(5) As Integer		' 入力データ（整数）
		Dim resf(Rn) As Single	' 結果データ、、、以下は削除予定

		Dim counter_total As Integer
		Dim reader As System.Xml.XmlTextReader

		counter_total = 0
		reader = New System.Xml.XmlTextReader(XmlFileName)
		reader.XmlResolver = Nothing

		'// 初期設定（ファイル・日付等）
		ext_def()

		Try
			Do While reader.Read()
				If reader.NodeType = System.Xml.XmlNodeType.Element Then
					If reader.Name = "Record" Then
						'// データ初期化
						base_u_init(datf1, datf2, dati1, dati2, resf, strTitle)

						'// データ読み込み
						If base_u_201(datf1, datf2, dati1, dati2, resf, strTitle, reader) > 0 Then
							counter_total += 1

							'// ファイルに保存
							base_u_170(datf1, datf2, dati1, dati2, resf, strTitle, counter_total, 1)
						End If

					End If
				End If
			Loop
		Catch excp As Exception
			' As in base_s_200, any failure zeroes the whole count.
			counter_total = 0
			FileClose(1)
		End Try

		reader.Close()

		Return counter_total

	End Function

	Private Function base_u_201(ByRef datf1 As Single(), ByRef datf2 As Single(), ByRef dati1 As Integer(), ByRef dati2 As Integer(), ByRef resf As Single(), ByRef title As String, ByRef reader As System.Xml.XmlTextReader) As Integer

		Dim gNode As String			' 読み込み中のノード
		Dim i As Integer
		Dim flg As Integer
		Dim fshapenumber, fshapetype As Integer
		Dim tDatF As Single() = New Single(7) {}
		Dim bar_d As String() = New String(MAX_BAR) {}
		Dim section As Integer

		' 鉄筋異配列設定、、、この場所に書くと文字配列の再生成にかかる
		' 要素名の設定
		For i = 0 To MAX_BAR
			' Builds the names D10 through D41 from bar_n, so ext_def must run first, as
			' base_u_200 does. bar_d has upper bound MAX_BAR.
			bar_d(i) = "D" & bar_n(i)
		Next

		section = 0
		Try
			Do While reader.Read()
				If reader.NodeType = System.Xml.XmlNodeType.Element Then
					gNode = reader.Name
					If gNode = "鉄骨柱" Then
						section = 1
					ElseIf gNode = "ベースプレート" Then
						section = 2
					ElseIf gNode = "アンカーボルト" Then
						section = 3
					ElseIf gNode = "コンクリート柱" Then
						section = 4
					ElseIf gNode = "鉄骨材料" Then
						dati1(6) = GetIntAttr(reader, "ID")
					ElseIf gNode = "種別" Then
						' Unlike CBase_s, 種別 is taken only inside the コンクリート柱 group.
						If section = 4 Then
							dati1(5) = GetIntAttr(reader, "ID")
						End If
					End If
				ElseIf reader.NodeType = System.Xml.XmlNodeType.Text Then
					Dim data As String
					data = reader.Value
					If gNode = "Name" Then
						title = data
					ElseIf gNode = "部材" Then
						If section = 1 Then
							get_stl_memb(data, fshapenumber, fshapetype, tDatF, 0)
							dati2(3) = fshapetype
							' Linear search over all seven entries, 0 to MAX_SHAPE.
							For i = 0 To MAX_SHAPE
								If fshapenumber = DATA_TO_SNUM(i) Then
									dati2(0) = i
									Exit For
								End If
							Next i
							For i = 0 To 7
								datf2(i) = tDatF(i)
							Next
						End If
					ElseIf gNode = "Hd" Then
						If section = 1 Then
							datf1(6) = str_to_float(data)
						End If
					ElseIf gNode = "B" Then
						If section = 2 Then
							' B and D fill plate slots 7 and 8 in group 2, and slots 0 and 1 in
							' group 4.
							datf1(7) = str_to_float(data)
						ElseIf section = 4 Then
							datf1(0) = str_to_float(data)
						End If
					ElseIf gNode = "D" Then
						If section = 2 Then
							datf1(8) = str_to_float(data)
						ElseIf section = 4 Then
							datf1(1) = str_to_float(data)
						End If
					ElseIf gNode = "間隔" Then
						If section = 3 Then
							datf1(9) = str_to_float(data)
						End If
					ElseIf gNode = "引張側の本数" Then
						If section = 3 Then
							dati1(0) = str_to_int(data, 0)
						End If
					ElseIf gNode = "全本数" Then
						If section = 3 Then
							dati1(1) = str_to_int(data, 0)
						End If
					ElseIf gNode = "径" Then
						If section = 3 Then
							dati1(2) = str_to_int(data, 0)
						End If
					ElseIf gNode = "F" Then
						If section = 3 Then
							dati1(3) = str_to_int(data, 0)
						End If
					ElseIf gNode = "コンクリート材料" Then
						If section = 4 Then
							get_concrete_data(data, fshapenumber, datf1(15))
						End If
					ElseIf gNode = "HOOP" Then
						If section = 4 Then
							get_bar_data2(data, bar_d, MAX_BAR, fshapenumber, dati1(7), dati1(4))
						End If
					ElseIf gNode = "HOOP筋材料" Then
						If section = 4 Then
							dati1(8) = get_list_index(data, bar_mat, 2)
						End If
					ElseIf gNode = "NL" Then
						datf1(2) = str_to_float(data)
					ElseIf gNode = "NE" Then
						datf1(3) = str_to_float(data)
					ElseIf gNode = "MS" Then
						datf1(4) = str_to_float(data)
					ElseIf gNode = "QS" Then
						datf1(5) = str_to_float(data)
					ElseIf gNode = "bh" Then
						datf1(10) = str_to_float(data)
					End If

				ElseIf reader.NodeType = System.Xml.XmlNodeType.EndElement Then
					' 終了タグ
					gNode = reader.Name
					If gNode = "鉄骨柱" Or gNode = "ベースプレート" Or gNode = "アンカーボルト" Or gNode = "コンクリート柱" Then
						section = 0
					ElseIf gNode = "Record" Then
						flg = 1
						Exit Do
					End If
				End If
			Loop
		Catch ex As System.Xml.XmlException
			Throw
		Catch
			flg = 0
		End Try

		Return flg

	End Function

	Private Sub ext_def()

		' Fills the bar tables read by base_u_201. Index i of bar_n pairs with index i of bar_at,
		' for example 10 with 0.71.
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

		stl_def()
		stl_def_add()

	End Sub

	'// 総和法から移植
	Public Function base_u_170(ByVal datf1 As Single(), ByVal datf2 As Single(), ByVal dati1 As Integer(), ByVal dati2 As Integer(), ByVal resf As Single(), ByVal title As String, ByVal n As Integer, Optional ByVal flag As Integer = 0) As Integer
		Dim i As Integer
		Dim dat As Short  ' 短整数（２バイト）のために必要

		FileOpen(1, FilWrk, OpenMode.Binary, OpenAccess.Write)
		Call title_fil(title, 0, (n - 1) * datsize + 1)
		'// 実数データ
		For i = Dn1 To Dn1Old + 1 Step -1
			FilePut(1, datf1(i))
		Next
		For i = 0 To Dn1Old
			FilePut(1, datf1(i))
		Next
		'// 実数データ
		For i = 0 To 7
			FilePut(1, datf2(i))
		Next
		' 結果データ
		For i = 0 To Rn
			FilePut(1, resf(i))
		Next
		' 整数データ
		For i = 0 To Sn1
			' Short narrowing overflows on out-of-range values, which aborts the run via
			' base_u_200.
			dat = dati1(i)
			FilePut(1, dat)
		Next
		For i = 0 To Sn2
			dat = dati2(i)
			FilePut(1, dat)
		Next

		FileClose(1)

		' Always returns 1, and errors propagate as exceptions.
		Return 1

	End Function

	Private Sub base_u_init(ByRef datf1 As Single(), ByRef datf2 As Single(), ByRef dati1 As Integer(), ByRef dati2 As Integer(), ByRef resf As Single(), ByRef title As String)
		Dim i As Integer

		' 旧形式データ
		For i = 0 To Dn1
			datf1(i) = 0
		Next
		' Only index 15 has a non-zero real default.
		datf1(15) = 21

		For i = 0 To Sn1
			dati1(i) = 0
		Next
		' The integer defaults are 1 and 4 for indices 0 and 1, 235 for 3 and 100 for 4. Anchor
		' tags missing from the record keep these values.
		dati1(0) = 1
		dati1(1) = 4
		dati1(3) = 235
		dati1(4) = 100

		For i = 0 To 7
			datf2(i) = 0
		Next
		For i = 0 To Sn2
			dati2(i) = 0
		Next

		For i = 0 To Rn
			resf(i) = 0
		Next

		' タイトル
		title = ""

	End Sub

End Class
