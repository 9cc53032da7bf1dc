' Converts one data file into chart output. Main validates the environment and then hands the data
' path to ReadXml. ReadXml picks a processing class from the file extension, stores the
' extension's family and number in the shared variables RC_S and job_id, and calls get_file_name,
' that class's _200 method and write_data in that order. Main then calls set_result. The shared
' variables XmlFileName, counter and FilWrk link these steps, so Main must set XmlFileName before
' ReadXml runs.
Imports System.IO

Module ToChart
    ''' <summary>
    ''' Entry point. It takes a single data file path from the command line. It stops with an
    ''' err_200 message before any processing if the environment check fails.
    ''' </summary>
    Sub Main()
        '-------------------------------------------------------------------------------
        ' コマンドライン引数の解析
        ' Call ToChart Data_File_Name
        '-------------------------------------------------------------------------------
        Dim DEBUG_MODE As Boolean = False
        ' Holds the temp directory path with a trailing backslash, and is used only to build
        ' XmlFileName.
        Dim InpPath As String
        Dim DataPath As String


        ' In debug mode both paths are fixed, and the command line and the temp directory are
        ' ignored.
        If DEBUG_MODE Then
            'For DebugLine or CommandLine
            DataPath = "C:\Temp\Test_SRC.P12"
            XmlFileName = "C:\Temp\Test_SRC_P12.Xml"
        Else
            'Get user temp directory.
            InpPath = Path.GetTempPath()
            ' Chr(92) is the backslash, so the later concatenation always gets a separator, for
            ' example "C:\Temp" becomes "C:\Temp\" and the XML path "C:\Temp\ToChart.Xml".
            If Right(InpPath, 1) <> Chr(92) Then InpPath += Chr(92)

            'Convert data
            XmlFileName = InpPath + "ToChart.Xml"
            ' Command() returns the whole argument string, so a path containing spaces is taken as
            ' a single path and is not split. The quotes around such a path are dropped.
            DataPath = Command().Trim(Chr(34))
        End If

        ' ToChart.Xml must already exist in the temp directory. If it is missing, error (-1) is
        ' shown and the program ends without reading the data file.
        If File.Exists(XmlFileName) = False Then
            err_200("実行環境に誤りがあります(-1)", 0) : Application.Exit() : Exit Sub
        End If

        ' An empty argument, or one made only of quotes such as "" (which the Trim reduces to
        ' empty), stops the program with error (-2).
        If DataPath = "" Then
            err_200("実行環境に誤りがあります(-2)", 0) : Application.Exit() : Exit Sub
        End If

        '-------------------------------------------------------------------------------
        ' ドロー指示符処理
        '-------------------------------------------------------------------------------
        ReadXml(DataPath)
        ' Runs after ReadXml whatever the extension, including when no Select Case branch matched.
        set_result()

        If DEBUG_MODE Then
            ' counter holds the value returned by the _200 method of the branch that ran.
            Dim str As String = CStr(counter) + "個のデータを書き出しました　"
            MsgBox(str, MsgBoxStyle.Information, "完了")
        End If

        Application.Exit()

    End Sub


    ''' <summary>
    ''' Dispatches on the extension of data_file. The file name itself is passed only to write_data,
    ''' together with 0.
    ''' </summary>
    Sub ReadXml(ByVal data_file As String)
        Dim Kind As String
        Dim Bcls As CBeam
        Dim Ccls As CCol
        Dim Scls As CSwall
        Dim Ascls As CBase_a
        Dim Cscls As CBase_c
        Dim Pcls As CPanel
        Dim Bfcls As CBeamF
        Dim BnCls As CBeam_n
        Dim BgCls As CBeam_g
        Dim CnCls As CCol_n
        Dim BsCls As CBase_s
        Dim BnsCls As CBase_n
        Dim PnsCls As CPanel_s
        Dim BuCls As CBase_u
        Dim BSRCls As CBeamSR
        Dim CSRCls As CColSR
        Dim CBaseAcls As CColBaseA
        Dim CBaseBcls As CColBaseB
        Dim PSRCls As CPanelSR
        Dim WSRCls As CWallSR
        Dim YRCCls As CYukoRC
        Dim YSRCCls As CYukoSRC

        ' GetExtension keeps the leading dot, so "C:\Temp\Test_SRC.P12" yields ".P12", which
        ' matches the case below.
        Kind = Path.GetExtension(data_file)
        ' RC_S is 0 for the R family, 1 for the S family and 2 for the P family. In every branch
        ' job_id equals the digits of the extension, so .R08 and .S08 share job_id 8 and differ
        ' only in RC_S. If no case matches, nothing is written and counter keeps its previous
        ' value.
        Select Case Kind
            Case ".R02"
                RC_S = 0
                job_id = 2
                ' Called only after RC_S and job_id have been set for this branch.
                get_file_name()
                Bcls = New CBeam
                counter = Bcls.beam_200()
                ' Runs after the _200 call, so counter is already set when the output is written.
                write_data(data_file, 0)

            Case ".R03"
                RC_S = 0
                job_id = 3
                get_file_name()
                Ccls = New CCol
                counter = Ccls.col_200()
                write_data(data_file, 0)

            Case ".R08"
                RC_S = 0
                job_id = 8
                get_file_name()
                Scls = New CSwall
                counter = Scls.swall_200()
                write_data(data_file, 0)

            Case ".R10"
                RC_S = 0
                job_id = 10
                get_file_name()
                Ascls = New CBase_a
                counter = Ascls.base_a_200()
                write_data(data_file, 0)

            Case ".R12"
                RC_S = 0
                job_id = 12
                get_file_name()
                Cscls = New CBase_c
                counter = Cscls.base_c_200()
                write_data(data_file, 0)

            Case ".R18"
                RC_S = 0
                job_id = 18
                get_file_name()
                Pcls = New CPanel
                counter = Pcls.panel_200()
                write_data(data_file, 0)

            Case ".R19"
                RC_S = 0
                job_id = 19
                get_file_name()
                Bfcls = New CBeamF
                ' CBeamF is given job_id 19 but is called through beam_200, the same method name
                ' that CBeam uses.
                counter = Bfcls.beam_200()
                write_data(data_file, 0)

            Case ".S05"
                RC_S = 1
                job_id = 5
                get_file_name()
                BnCls = New CBeam_n
                counter = BnCls.beam_n_200()
                write_data(data_file, 0)

            Case ".S06"
                RC_S = 1
                job_id = 6
                get_file_name()
                BgCls = New CBeam_g
                counter = BgCls.beam_g_200()
                write_data(data_file, 0)

            Case ".S07"
                RC_S = 1
                job_id = 7
                get_file_name()
                CnCls = New CCol_n
                counter = CnCls.col_n_200()
                write_data(data_file, 0)

            Case ".S08"
                RC_S = 1
                job_id = 8
                get_file_name()
                BsCls = New CBase_s
                counter = BsCls.base_s_200()
                write_data(data_file, 0)

            Case ".S13"
                RC_S = 1
                job_id = 13
                get_file_name()
                BnsCls = New CBase_n
                counter = BnsCls.base_n_200()
                write_data(data_file, 0)

            Case ".S14"
                RC_S = 1
                job_id = 14
                get_file_name()
                PnsCls = New CPanel_s
                counter = PnsCls.panel_s_200()
                write_data(data_file, 0)

            Case ".S15"
                RC_S = 1
                job_id = 15
                get_file_name()
                BuCls = New CBase_u
                counter = BuCls.base_u_200()
                write_data(data_file, 0)

            Case ".P01"
                RC_S = 2
                job_id = 1
                get_file_name()
                BSRCls = New CBeamSR
                counter = BSRCls.beam_200()
                write_data(data_file, 0)
            Case ".P02"
                RC_S = 2
                job_id = 2
                get_file_name()
                CSRCls = New CColSR
                counter = CSRCls.col_200()
                write_data(data_file, 0)
            Case ".P03"
                RC_S = 2
                job_id = 3
                get_file_name()
                CBaseAcls = New CColBaseA
                counter = CBaseAcls.col_200()
                write_data(data_file, 0)
            Case ".P04"
                RC_S = 2
                job_id = 4
                get_file_name()
                CBaseBcls = New CColBaseB
                counter = CBaseBcls.col_200()
                write_data(data_file, 0)
            Case ".P05"
                RC_S = 2
                job_id = 5
                get_file_name()
                PSRCls = New CPanelSR
                counter = PSRCls.panel_200()
                write_data(data_file, 0)
            Case ".P06"
                RC_S = 2
                job_id = 6
                get_file_name()
                WSRCls = New CWallSR
                counter = WSRCls.swall_200()
                write_data(data_file, 0)

            Case ".P11"
                RC_S = 2
                job_id = 11
                get_file_name()
                YRCCls = New CYukoRC
                ' Both .P11 and .P12 call beam_200 on their own class, CYukoRC and CYukoSRC.
                counter = YRCCls.beam_200()
                write_data(data_file, 0)
            Case ".P12"
                RC_S = 2
                job_id = 12
                get_file_name()
                YSRCCls = New CYukoSRC
                counter = YSRCCls.beam_200()
                write_data(data_file, 0)
        End Select

        ' The work file named by FilWrk is removed after processing, even when no extension
        ' matched. The existence check keeps Delete from running when no work file exists.
        If File.Exists(FilWrk) = True Then
            File.Delete(FilWrk)
        End If

    End Sub

End Module
