''' <summary>
''' 全フォームが共有する変数（定数、入力データ、構造データ、計算結果、3D作画）と、
''' データファイルの読込み、一時ファイル、端数処理、時間表示のルーチン。
''' 配列は添字1から使う。
''' </summary>
Public Module FEM3VRGlobal
    '定数
    Public Const Cr As String = vbCrLf
    ''' <summary>
    ''' Ndim is the number of degrees of freedom per node; Ngaus is the number of Gauss points per
    ''' direction.
    ''' </summary>
    Public Ndim As Integer = 3, Ngaus As Integer = 3
    'Kversion：1 陰解法（このプログラム）
    Public Kversion As Integer = 1

    'ファイルと文字列
    Public Fm As String = "", Fy As String = "", Fstruct As String = "", Fgraph As String = ""
    ''' <summary>
    ''' DirOpen always ends with a directory separator (see DfileInputU).
    ''' </summary>
    Public DirOpen As String = "", Title As String = "", CalcRes As String = ""

    '処理の種類と設定
    Public KindPost, KfileOK, KindGraph, KvalueG, NPgraph, Kscreen, KrearTreat, KdispMat, KmousePoint As Integer
    Public KindBatch, Kfinish, KindSolver As Integer

    '解析条件
    Public KAnal, KindSLoad, KindVEqua, KindDamp, KindLvib, Kboundfree As Integer
    Public Nstep, NstepF, NdivCyc, NKmax As Integer
    Public TimeMax, DTime, TimeNew, AngleN, FreqLVib, EpsCalc As Single

    '構造データ
    Public KindElem, Npoint, Nelem, Nmat, Nall, Nstress, Nvar As Integer
    Public Xdata(), Ydata(), Zdata() As Single
    ''' <summary>
    ''' NNelem(element, local node 1 to 20) holds global node numbers; NumMat(element) holds the
    ''' material number.
    ''' </summary>
    Public NNelem(,), NumMat() As Integer
    ''' <summary>
    ''' DataMat(material, 1 to 3). Column 3 is divided by AccGrav in VibDataPrep to give the mass
    ''' per unit volume.
    ''' </summary>
    Public DataMat(,) As Single

    '減衰
    Public CoeffM, CoeffK As Single
    ''' <summary>
    ''' Both arrays are sized to Norder in VibDataPrep, one entry per free degree of freedom.
    ''' </summary>
    Public RMmatrix(), Cmatrix() As Single
    Public Norder As Integer

    '境界条件
    Public NboundP, NboundS As Integer
    Public NrestP(), JdirectP(,), KBsurf(,), JdirectS(,) As Integer
    Public VdirectP(,), VdirectS(,) As Single

    '静荷重
    Public Nforce, NforceA, Nsurf, KindGrav, KindRevF As Integer
    Public KPforce(), KPsurf(,) As Integer
    Public Force(,), XFA(), YFA(), ZFA(), ForceA(,), Pnorm() As Single
    Public GravMulti(3) As Single
    ''' <summary>
    ''' EpsL, CInc and CRed control the point search in ElemFA: convergence distance, limit on
    ''' natural coordinates, and step shortening.
    ''' </summary>
    Public RevPS, AccGrav, EpsL, CInc, CRed As Single

    'ばねとダンパー
    Public Nspring, Ndamp As Integer
    Public KPspring(,), KPdamp(,) As Integer
    ''' <summary>
    ''' Cspring holds the negated spring constants from the file.
    ''' </summary>
    Public Cspring(,), Fspring(,), DataDamp(,) As Single

    '振動外力
    Public NPvib, NLvib, NvibTime As Integer
    Public KPvib(), JLoadVib(,) As Integer
    Public FLvibTime(,), DataFreq(,) As Single

    '要素計算の作業領域
    Public NPrefer(), Kcomp(), KRcomp() As Integer
    ''' <summary>
    ''' Shared element work arrays, indexed 1 to 20. ShapeFunc, JacobElem and ElemFA overwrite them,
    ''' so a routine cannot keep its own element here across calls to them.
    ''' </summary>
    Public XE(20), YE(20), ZE(20) As Double
    Public Shape(20), Dx(20), Dy(20), Dz(20) As Double
    ''' <summary>
    ''' Global positions of the 27 Gauss points of the current element (JacobElem with a non-zero
    ''' kind).
    ''' </summary>
    Public XG(27), YG(27), ZG(27) As Double
    Public RinvJ(3, 3) As Double
    Public PosGaus(3), WeightG(3) As Double
    Public Rlenmax As Single
    Public AxisMax(3), AxisMin(3) As Single

    '計算結果（現在の出力ステップ）
    'Tdisp：節点変位（δX,δY,δZ）、Tstress：節点応力（σx～σmises の10個）
    Public Kstep As Integer
    ''' <summary>
    ''' CfileInputU writes Tdisp(node, 1 to 3) without resizing it, so it must already hold Npoint
    ''' rows. Tstress is resized there.
    ''' </summary>
    Public Tdisp(,), Tstress(,), Tu() As Single
    Public Xnew(), Ynew(), Znew() As Single

    'グラフ
    Public KPgraph(20) As Integer

    '3D作画
    Public KE1, KE2, NSdraw As Integer
    ''' <summary>
    ''' KdrawElem(element) is 1 when drawn and 0 when hidden. KSelem(element, face) uses the codes
    ''' 0/1/2 of FEM3VR3DView. KEorder and KSorder hold the sorted face list 1..NSdraw.
    ''' </summary>
    Public KdrawElem(), KSelem(,), KEorder(), KSorder() As Integer
    Public KsurfPoint(8) As Integer
    'KE3DCut(1)：面切断の実行（0:なし）、(2)：切断面の軸（1:X 2:Y 3:Z）、(3)：残す側（1:小さい側 2:大きい側）
    Public KE3DCut(3) As Integer
    Public DispRatio, DistFactor, HFactor, Eyeh, EyeAngle, Rlenmodel, ZRotate As Single
    Public XaxisMin, XaxisMax, YaxisMin, YaxisMax As Single
    Public Xlower, Xupper, Ylower, Yupper As Single
    Public CenterPos(3) As Single
    ''' <summary>
    ''' Indexed 1 to 4 in both directions; the column-4 entries of rows 1 to 3 are the translation
    ''' used by ModelTrans.
    ''' </summary>
    Public TransMat(4, 4) As Single
    Public Xmodel(), Ymodel(), Zmodel(), Xmodel2(), Ymodel2(), Zmodel2() As Single
    Public Xview(), Yview(), Zview(), Xview2(), Yview2(), Zview2() As Single
    Public Xscreen(), Yscreen(), Xscreen2(), Yscreen2() As Single
    Public Xdraw(8), Ydraw(8) As Single
    ''' <summary>
    ''' Index 1 is the drag start and index 2 the end, first in pixels and then, after MouseCalc, in
    ''' projected coordinates.
    ''' </summary>
    Public Xmouse(2), Ymouse(2) As Single

    'データファイル読込みの作業領域（読み込んだ行と次に読む行の位置）
    Private DataLines() As String, DataPos As Integer

    Private Sub DataOpen(ByVal f As String)
        ' The whole file is read at once. DataPos counts the lines already consumed.
        DataLines = System.IO.File.ReadAllLines(f)
        DataPos = 0
    End Sub

    ''' <summary>次の空でない行（ファイル終端なら例外）</summary>
    Private Function DataLine() As String
        Do
            ' Running past the last line raises an exception instead of returning an empty line,
            ' so a short file fails at the first missing item.
            If DataPos > DataLines.GetUpperBound(0) Then Throw New System.IO.EndOfStreamException("データが不足しています")
            DataPos += 1
        Loop While DataLines(DataPos - 1).Trim() = ""
        Return DataLines(DataPos - 1).Trim()
    End Function

    ''' <summary>次の行を「,」で区切った項目（添字0から）</summary>
    Private Function DataFields() As String()
        Return DataLine().Split(",")
    End Function

    ''' <summary>「見出し,値」の行の値</summary>
    Private Function DataValue() As Single
        Return CSng(DataFields()(1))
    End Function

    ''' <summary>区切り行（＜…＞）を確かめる</summary>
    Private Sub DataSection(ByVal mark As String)
        Dim str1 As String = DataLine()
        ' The mark must equal the whole trimmed line.
        If str1 <> mark Then Throw New System.IO.InvalidDataException(mark & " がありません：" & str1)
    End Sub

    ''' <summary>区切り行と件数の行を読み、件数を返す（次の項目名の行は読み飛ばす）</summary>
    Private Function DataCount(ByVal mark As String) As Integer
        Dim n As Integer
        DataSection(mark)
        n = CInt(DataValue())
        ' The count line is followed by a column-heading line, which is read and discarded here.
        DataLine()
        Return n
    End Function

    ''' <summary>
    ''' 入力データファイルを読む（解析条件、材料、境界条件、荷重、ばね、ダンパー、振動外力）。
    ''' 構造データファイル名 Fstruct は入力データファイルのフォルダからの相対名。不正なファイルは例外
    ''' </summary>
    Public Sub DfileInputU(ByVal f As String)
        Dim i, k, n As Integer
        Dim a() As String
        DataOpen(f)
        ' The first line of the file is skipped.
        DataLine()
        Title = DataLine()
        DirOpen = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(f)) & System.IO.Path.DirectorySeparatorChar
        ' The third non-blank line names the structure file in field 1, taken relative to the
        ' input file's folder.
        Fstruct = System.IO.Path.Combine(DirOpen, DataFields()(1).Trim())
        DataSection("＜解析条件＞")
        KAnal = DataValue() : KindSLoad = DataValue() : KindVEqua = DataValue()
        KindDamp = DataValue() : KindLvib = DataValue() : Kboundfree = DataValue()
        DataSection("＜一般応答の条件＞")
        TimeMax = DataValue() : DTime = DataValue() : NstepF = DataValue() : Nstep = DataValue()
        DataSection("＜周波数応答の条件＞")
        FreqLVib = DataValue() : NdivCyc = DataValue() : NKmax = DataValue() : EpsCalc = DataValue()

        DataSection("＜材料データ＞")
        ' The material count line is followed by a heading line, skipped here.
        Nmat = DataValue() : DataLine()
        ReDim DataMat(Nmat, 3)
        For i = 1 To Nmat
            a = DataFields()
            For k = 1 To 3
                ' Rows are stored by the material number in field 0, not by reading order, so that
                ' number must lie within 1 to Nmat.
                DataMat(CInt(a(0)), k) = CSng(a(k))
            Next k
        Next i
        DataSection("＜減衰データ＞")
        CoeffM = DataValue() : CoeffK = DataValue()

        NboundP = DataCount("＜節点境界条件＞")
        ReDim NrestP(NboundP), JdirectP(NboundP, 3), VdirectP(NboundP, 3)
        For i = 1 To NboundP
            a = DataFields()
            NrestP(i) = CInt(a(0))
            For k = 1 To 3
                ' Fields: node number, three restraint flags, then three prescribed values.
                JdirectP(i, k) = CInt(a(k)) : VdirectP(i, k) = CSng(a(k + 3))
            Next k
        Next i
        NboundS = DataCount("＜面境界条件＞")
        ReDim KBsurf(NboundS, 2), JdirectS(NboundS, 3), VdirectS(NboundS, 3)
        For i = 1 To NboundS
            a = DataFields()
            KBsurf(i, 1) = CInt(a(0)) : KBsurf(i, 2) = CInt(a(1))
            For k = 1 To 3
                ' Fields: element, face, three restraint flags, then three values.
                JdirectS(i, k) = CInt(a(k + 1)) : VdirectS(i, k) = CSng(a(k + 4))
            Next k
        Next i

        Nforce = DataCount("＜節点荷重＞")
        ReDim KPforce(Nforce), Force(Nforce, 3)
        For i = 1 To Nforce
            a = DataFields()
            KPforce(i) = CInt(a(0))
            For k = 1 To 3
                Force(i, k) = CSng(a(k))
            Next k
        Next i
        NforceA = DataCount("＜座標位置荷重＞")
        ReDim XFA(NforceA), YFA(NforceA), ZFA(NforceA), ForceA(NforceA, 3)
        For i = 1 To NforceA
            a = DataFields()
            XFA(i) = CSng(a(0)) : YFA(i) = CSng(a(1)) : ZFA(i) = CSng(a(2))
            For k = 1 To 3
                ForceA(i, k) = CSng(a(k + 2))
            Next k
        Next i
        Nsurf = DataCount("＜面荷重＞")
        ReDim KPsurf(Nsurf, 2), Pnorm(Nsurf)
        For i = 1 To Nsurf
            a = DataFields()
            KPsurf(i, 1) = CInt(a(0)) : KPsurf(i, 2) = CInt(a(1)) : Pnorm(i) = CSng(a(2))
        Next i

        DataSection("＜物体力＞")
        KindGrav = DataValue()
        a = DataFields()
        For k = 1 To 3
            ' Field 0 is a label; fields 1 to 3 are the factors for X, Y and Z.
            GravMulti(k) = CSng(a(k))
        Next k
        KindRevF = DataValue() : RevPS = DataValue() : AccGrav = DataValue()

        'ばね定数はファイルでは正の値。計算フォームは対角から Cspring を引くので符号を変えて持つ
        Nspring = DataCount("＜ばねデータ＞")
        ReDim KPspring(Nspring, 2), Cspring(Nspring, 3), Fspring(Nspring, 3)
        For i = 1 To Nspring
            a = DataFields()
            KPspring(i, 1) = CInt(a(0)) : KPspring(i, 2) = CInt(a(1))
            For k = 1 To 3
                Cspring(i, k) = -CSng(a(k + 1)) : Fspring(i, k) = CSng(a(k + 4))
            Next k
        Next i
        Ndamp = DataCount("＜ダンパーデータ＞")
        ReDim KPdamp(Ndamp, 2), DataDamp(Ndamp, 4)
        For i = 1 To Ndamp
            a = DataFields()
            KPdamp(i, 1) = CInt(a(0)) : KPdamp(i, 2) = CInt(a(1))
            For k = 1 To 4
                DataDamp(i, k) = CSng(a(k + 1))
            Next k
        Next i

        NPvib = DataCount("＜振動外力データ＞")
        ReDim KPvib(NPvib), JLoadVib(NPvib, 3)
        NLvib = 0
        For i = 1 To NPvib
            a = DataFields()
            KPvib(i) = CInt(a(0))
            For k = 1 To 3
                JLoadVib(i, k) = CInt(a(k))
                ' NLvib is the number of loaded (node, direction) pairs. It fixes the column count
                ' of the time table and the row count of the amplitude table.
                If JLoadVib(i, k) > 0 Then NLvib += 1
            Next k
        Next i
        '一般応答は時間番号0～NvibTime の外力表、周波数応答は加振方向ごとの振幅と位相
        If KAnal = 0 Then
            n = DataCount("＜振動外力の時間データ＞")
            NvibTime = n - 1
            ' Rows are stored by the time number in field 0 (0 to NvibTime), and columns 1 to
            ' NLvib follow JLoadVib order.
            ReDim FLvibTime(NvibTime, NLvib)
            For i = 1 To n
                a = DataFields()
                For k = 1 To NLvib
                    FLvibTime(CInt(a(0)), k) = CSng(a(k))
                Next k
            Next i
        Else
            DataSection("＜振動外力の振幅データ＞")
            ' Skips the heading line after the section mark.
            DataLine()
            ReDim DataFreq(NLvib, 2)
            For i = 1 To NLvib
                a = DataFields()
                DataFreq(i, 1) = CSng(a(0)) : DataFreq(i, 2) = CSng(a(1))
            Next i
        End If
    End Sub

    ''' <summary>構造データファイルを読む（Title、節点座標、要素の節点番号と材料番号）。不正なファイルは例外</summary>
    Public Sub Dfile2InputU(ByVal f As String)
        Dim i, k As Integer
        Dim a() As String
        DataOpen(f)
        DataLine()
        Title = DataLine()
        KindElem = DataValue()
        Npoint = DataCount("＜節点データ＞")
        ReDim Xdata(Npoint), Ydata(Npoint), Zdata(Npoint)
        For i = 1 To Npoint
            a = DataFields()
            k = CInt(a(0))
            ' Coordinates are stored by the node number in field 0, so node numbers must lie
            ' within 1 to Npoint.
            Xdata(k) = CSng(a(1)) : Ydata(k) = CSng(a(2)) : Zdata(k) = CSng(a(3))
        Next i
        Nelem = DataCount("＜要素データ＞")
        ReDim NNelem(Nelem, 20), NumMat(Nelem)
        For i = 1 To Nelem
            a = DataFields()
            ' Field 0 is the element number, field 1 the material, and fields 2 to 21 the 20
            ' nodes.
            NumMat(CInt(a(0))) = CInt(a(1))
            For k = 1 To 20
                NNelem(CInt(a(0)), k) = CInt(a(k + 1))
            Next k
        Next i
    End Sub

    ''' <summary>
    ''' 計算結果ファイル f を読む。kstep = -1：確認だけで、ki = 出力ステップ数（ステップか＜最大値データ＞が
    ''' なければ 0）。kstep ≥ 0：そのステップの変位を Tdisp、応力を Tstress、時間を TimeNew（角度を AngleN）へ
    ''' 読み、ki = 1（そのステップがなければ 0）
    ''' </summary>
    Public Sub CfileInputU(ByVal f As String, ByRef ki As Integer, ByVal kstep As Integer)
        Dim i, k, nh As Integer
        Dim kmax As Boolean
        Dim str1 As String
        Dim a() As String
        ki = 0
        Try
            Using sr As New System.IO.StreamReader(f)
                Do
                    str1 = sr.ReadLine()
                    If str1 Is Nothing Then Exit Do
                    a = str1.Split(",")
                    ' Both the time-history and the in-cycle step headers count as output steps in
                    ' nh.
                    If a(0) = "＜時間メッシュ番号、時間＞" Or a(0) = "＜周期内メッシュ番号、角度、周期内時間＞" Then
                        nh += 1
                        If kstep >= 0 And CInt(a(1)) = kstep Then
                            ' A header with four fields is a frequency-response step (number,
                            ' angle, time); with three fields it is a time step.
                            If a.Length > 3 Then
                                AngleN = CSng(a(2)) : TimeNew = CSng(a(3))
                            Else
                                TimeNew = CSng(a(2))
                            End If
                            ' Skips ahead to the displacement section of the requested step.
                            Do
                                str1 = sr.ReadLine()
                            Loop Until str1 = "＜変位データ＞" Or str1 Is Nothing
                            ' Skips the heading line of the displacement table.
                            sr.ReadLine()
                            For i = 1 To Npoint
                                a = sr.ReadLine().Split(",")
                                For k = 1 To 3
                                    ' Fields 2 to 4 of each row are the X, Y and Z displacements.
                                    Tdisp(i, k) = CSng(a(k + 1))
                                Next k
                            Next i
                            ' Skips the stress section mark and its heading line.
                            sr.ReadLine() : sr.ReadLine()
                            ReDim Tstress(Npoint, 10)
                            For i = 1 To Npoint
                                a = sr.ReadLine().Split(",")
                                For k = 1 To 10
                                    ' Fields 2 to 11 are the ten stress values.
                                    Tstress(i, k) = CSng(a(k + 1))
                                Next k
                            Next i
                            ki = 1
                            Exit Sub
                        End If
                    ElseIf str1 = "＜最大値データ＞" Then
                        kmax = True
                    End If
                Loop
            End Using
            ' When checking, the step count is reported only if the maximum-value section was also
            ' found; otherwise ki stays 0.
            If kstep < 0 And kmax Then ki = nh
        Catch ex As Exception
            ' Any failure (missing file, short or malformed data) reports 0.
            ki = 0
        End Try
    End Sub

    ''' <summary>ファイル名 full から拡張子を除いた名前（フォルダ付き）を fbase へ</summary>
    Public Sub FileName(ByVal full As String, ByRef fbase As String)
        Dim i As Integer = full.LastIndexOf(".")
        ' The dot must come after the last separator. "a\b.txt" gives "a\b", while "C:\d.x\run" is
        ' returned unchanged.
        If i > full.LastIndexOf("\") And i > full.LastIndexOf("/") Then
            fbase = full.Substring(0, i)
        Else
            fbase = full
        End If
    End Sub

    ''' <summary>設定ファイル（利用者のフォルダ）の名前</summary>
    Private Function SettingFilePath(ByVal name As String) As String
        Dim dir As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FEM3VibRes")
        ' CreateDirectory does nothing when the folder already exists, so every call can make sure
        ' it is there.
        System.IO.Directory.CreateDirectory(dir)
        Return System.IO.Path.Combine(dir, name)
    End Function

    ''' <summary>入力データファイルと計算結果ファイルの名前を次回のために保存</summary>
    Public Sub TmpFileOut()
        System.IO.File.WriteAllLines(SettingFilePath("FEM3VRTmp.txt"), {Fm, Fy})
    End Sub

    ''' <summary>前回の入力データファイルと計算結果ファイルの名前を読む（なければ何もしない）</summary>
    Public Sub TmpFileIn()
        Dim a() As String
        Try
            a = System.IO.File.ReadAllLines(SettingFilePath("FEM3VRTmp.txt"))
            ' A missing file or an unreadable one is ignored, and the names already in Fm and Fy
            ' are kept.
            Fm = a(0) : Fy = a(1)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>画面の設定（Kscreen）を保存</summary>
    Public Sub OptFileOut()
        System.IO.File.WriteAllText(SettingFilePath("FEM3VROpt.txt"), CStr(Kscreen))
    End Sub

    ''' <summary>画面の設定（Kscreen）を読む（なければ標準のまま）</summary>
    Public Sub OptFileIn()
        Try
            Kscreen = CInt(System.IO.File.ReadAllText(SettingFilePath("FEM3VROpt.txt")))
        Catch ex As Exception
        End Try
    End Sub

    '計算開始の時刻
    Private TimeStart As Date

    ''' <summary>kind 0：開始時刻を記録して日時を s へ。kind 1：現在時刻と開始からの経過時間を s へ</summary>
    Public Sub TimCal(ByVal kind As Integer, ByRef s As String)
        If kind = 0 Then
            TimeStart = Now
            s = TimeStart.ToString("yyyy/MM/dd HH:mm:ss")
        Else
            ' Needs a previous call with kind 0; the elapsed time is in seconds, to one decimal.
            s = Now.ToString("HH:mm:ss") & "（経過" & Str(Math.Round((Now - TimeStart).TotalSeconds, 1)) & "秒）"
        End If
    End Sub

    ''' <summary>空きメモリ（kB）</summary>
    Public Function FreeMemoryGet() As Single
        ' Available physical memory in bytes, divided by 1000.
        Return CSng(New Microsoft.VisualBasic.Devices.ComputerInfo().AvailablePhysicalMemory / 1000.0)
    End Function

    ''' <summary>
    ''' 端数処理の設定：v（グループの最大値の10^-6 倍）の桁で四捨五入する kind、nb を求める。
    ''' kind 0：処理なし（v = 0）、1：小数 nb 桁、2：10^nb の倍数
    ''' </summary>
    Public Sub RoundPrep(ByRef kind As Integer, ByRef nb As Integer, ByVal v As Single)
        Dim e As Integer
        If v <= 0 Then
            kind = 0 : nb = 0
            Exit Sub
        End If
        ' Example: v = 0.0034 gives e = -3, so kind 1 with 3 decimals. v = 250 gives e = 2, so
        ' kind 2 and rounding to multiples of 100.
        e = CInt(Math.Floor(Math.Log10(v)))
        If e < 0 Then
            ' The cap of 15 keeps within the largest number of decimals Math.Round accepts.
            kind = 1 : nb = Math.Min(-e, 15)
        Else
            kind = 2 : nb = e
        End If
    End Sub

    ''' <summary>時間の端数処理の設定：時間刻み dt を正確に表す最少の小数桁数 nb（0～7、なければ kind 0）</summary>
    Public Sub RoundPrep2(ByRef kind As Integer, ByRef nb As Integer, ByVal dt As Single)
        For nb = 0 To 7
            ' Example: dt = 0.025 first matches at nb = 3. A dt of 0 matches at nb = 0.
            If Math.Abs(Math.Round(dt, nb) - dt) <= Math.Abs(dt) * 0.000001 Then
                kind = 1
                Exit Sub
            End If
        Next nb
        kind = 0 : nb = 0
    End Sub

    ''' <summary>RoundPrep、RoundPrep2 の設定 kind、nb で v を四捨五入</summary>
    Public Sub RoundTreat(ByVal kind As Integer, ByVal nb As Integer, ByRef v As Single)
        Select Case kind
            Case 1
                v = CSng(Math.Round(v, nb, MidpointRounding.AwayFromZero))
            Case 2
                ' Example with nb = 2: 1234.5 gives 12.345, which rounds to 12 and becomes 1200.
                ' Kind 0 leaves v as it is.
                v = CSng(Math.Round(v / 10.0 ^ nb, MidpointRounding.AwayFromZero) * 10.0 ^ nb)
        End Select
    End Sub

    ''' <summary>要素の作画の準備：全要素を作画範囲にし、作画用の配列を確保</summary>
    Public Sub Elem3DPrep()
        Dim i As Integer
        ' Resets the drawing range to all elements and makes every element visible, which undoes
        ' earlier plane cuts and rectangle searches.
        KE1 = 1 : KE2 = Nelem
        ReDim KdrawElem(Nelem)
        For i = 1 To Nelem
            KdrawElem(i) = 1
        Next i
        ReDim Xmodel(Npoint), Ymodel(Npoint), Zmodel(Npoint)
        ReDim Xview(Npoint), Yview(Npoint), Zview(Npoint)
        ReDim Xscreen(Npoint), Yscreen(Npoint)
        ' Six entries per element, so SurfSort can list every face of every element.
        ReDim KEorder(6 * Nelem), KSorder(6 * Nelem)
    End Sub

End Module
