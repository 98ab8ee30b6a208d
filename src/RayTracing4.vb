Imports System.Math

''' <summary>
''' All scene data, the current ray and every intermediate value live in class fields, and the
''' subroutines pass data only through them. Call order matters: RAYST reads COST, N and NCOSP left
''' by SRTR, and SHADOW reuses IBV, IORB, IOR, IAND, IPRA and T from CROSS, so SHADOW must never run
''' inside CROSS's loops.
''' </summary>
Public Class RayTracing4
    Inherits System.Windows.Forms.Form

    Dim g As System.Drawing.Graphics                 '全体共通
    Dim Status, oldStatus, NewStatus As Integer      '全体共通
    Dim ProcessingSw, ReviewSw As Integer   '全体共通
    Dim RotRight, ShiftUp As String
    Dim RotTh, ShiftDz As Single
    Dim D_org As Single
    'ループカウンター Long 型を使用しない
    Dim ILG, ILVL, KPRP, IPR, IPRMX, IOR, IORMX, MB, MA As Integer
    Dim IAND, IBV, IBVMX, IORB As Integer
    Dim IX, IY, IYMX, IXMX2, IYMX2 As Integer       'RayTracingSub
    Dim IOUT, ISTACK, IPULL, IPUSH As Integer       'RayTracingSub
    Dim YS, YMXH, VNY2, DD, VBX, VBY, VBZ As Single 'RayTracingSub
    Dim DDNX, DDNY, DDNZ As Single                  'RayTracingSub
    Dim VLX, VLY, VLZ As Single                     'RayTracingSub
    Dim XS, XMXH, CX, CY, CZ, CXI, CYI, CZI As Single 'RayTracingSub
    Dim VAN, VAX, VAY, VAZ, ULX, ULY, ULZ As Single 'RayTracingSub
    Dim VX, VY, VZ, NX, NY, NZ As Single            'RayTracingSub
    Dim ENERGY, RD, GR, BL As Single                'RayTracingSub
    Dim COST, COS2 As Single                        'RayTracingSub
    Dim N_PL, A, B, C, EZ, VPNN, VPNX, VPNY, VPNZ As Single   'INITPRSub
    Dim FX, LAX, LAY, LAZ, LAN, EPS1, EPS2 As Single  'INITPRSub
    Dim DGR, THX, THY, THZ, CSX, CSY, CSZ, SNX, SNY, SNZ As Single 'INITRSub
    Dim UAX, UAY, UAZ, NAX, NAY, NAZ As Single      'INITRSub
    Dim TMN, T, TIN, XIN, YIN, ZIN, CX1, CY1, CZ1 As Single  'CROSSSub
    Dim IPRA, IPRB, IPRX, IANDB, INSD, ISBOX, ISBOXX, ICROSS, ISGO As Integer '(CROSSSub)
    Dim VN, CMX, CMY, CMZ, AC, BC, CC, DC As Single        '(CROSSPSub)
    Dim SGVX, SGVY, SGVZ As Single                                '(CROSSPSub)
    Dim VXdbl, VYdbl, VZdbl, CMXdbl, CMYdbl, CMZdbl As Double     '(CROSSPSub)
    Dim Adbl, Bdbl, C_dbl, ACdbl, BCdbl, CCdbl, DCdbl As Double   '(CROSSPSub)
    Dim AXYdbl, AYZdbl, AZXdbl As Double                                  '(CROSSPSub)
    Dim FINSD, AMB, LX, LY, LZ, SR, COSTH, BRIGHT, BRE, DIFF As Single '(RAYINTSub)
    Dim HAX, HAY, HAZ, HAN, HX, HY, HZ, COSBT, HL As Single         '(RAYINTSub)
    Dim ISG, IRP, IGP, IBP As Integer               '(RAYINTSub)
    Dim AXY, AYZ, AZX, NAN, NN As Single            '(NORMALSub)
    Dim VXT, VYT, VZT As Single                     '(SHADOWSub)
    Dim DTXTR, DTXTR2, TH As Single                 '(TEXTURESub)
    Dim N, NCP2, NCOSP, SA, SB, TR, N2COST As Single '(SRTRSub)
    Dim ENGYA, ENGYP, CPW, PX, PY, PZ, VXA, VYA, VZA As Single 'RAYSTSub
    Dim IOUTA, ITX, JCOLR, IOUTT As Integer         'RAYSTSub

    '計算データ類(入力)
    Dim RX, RY, RZ As Single
    Dim VPNAX, VPNAY, VPNAZ As Single
    Dim D, WDU As Single              'IPMD は最大物体数
    Dim IXMX1, IYMX1, IYSMX As Integer           'IXMX1,IYMX1 : 画像の幅の1/2,1/2
    ''' <summary>
    ''' ILGMX, IPMD, IAMD and IBMD fix array bounds when the form is built. A scene file with more
    ''' lights, objects or members raises an index error while reading.
    ''' </summary>
    Dim NLG As Integer, ILGMX As Integer = 40
    Dim LGTSX, LGTSY, LGTSZ, LGT As Single
    Dim LGX(ILGMX), LGY(ILGMX), LGZ(ILGMX), LGA(ILGMX) As Single
    Dim LXA(ILGMX), LYA(ILGMX), LZA(ILGMX) As Single
    Dim IPMD As Integer = 80, KPR(IPMD) As Integer, KSF(IPMD) As Integer, CAMB(IPMD) As Single, CDIFF(IPMD) As Single
    Dim SREF(IPMD) As Single, ILGT(IPMD) As Integer, KPLGT(IPMD) As Integer, RFRIND(IPMD) As Single
    Dim CTRNSP(IPMD) As Single, DTX(IPMD) As Single, KTX(IPMD) As Integer
    Dim ISGP(IPMD) As Integer, IROTP(IPMD) As Integer, AP(IPMD), BP(IPMD), CP(IPMD) As Single
    Dim DGX(IPMD), DGY(IPMD), DGZ(IPMD) As Single, AXYP(IPMD), AYZP(IPMD), AZXP(IPMD) As Single, XM(IPMD), YM(IPMD), ZM(IPMD) As Single
    Dim IR(IPMD) As Integer, IG(IPMD) As Integer, IB(IPMD) As Integer
    Dim IOMD As Integer = IPMD, IAMD As Integer = 40, IBMD As Integer = 40, IOBMD As Integer = IPMD   ' 読込
    Dim MAND(IOMD, IAMD), IANDMX(IOMD) As Integer, MBV(IBMD) As Integer, MOR(IBMD, IOBMD), IORBMX(IBMD) As Integer  ' データ:
    ''' <summary>
    ''' IXMX sizes IRED, IGRN and IBLU with 640 here. INITPR later reassigns IXMX without resizing
    ''' them. IX reaches 2*IXMX1 - 1, so IXMX1 up to 320 fits.
    ''' </summary>
    Dim IXMX As Integer = 640, ILVLMX As Integer = 40                                ' データ:
    'グローバル変数
    Dim IRED(IXMX) As Integer, IGRN(IXMX) As Integer, IBLU(IXMX) As Integer
    '再帰処理用スタック
    Dim SCX(ILVLMX), SCY(ILVLMX), SCZ(ILVLMX), SVX(ILVLMX), SVY(ILVLMX), SVZ(ILVLMX), SENGY(ILVLMX) As Single
    ''' <summary>
    ''' ILVLMX is read again from the scene file, but these stack arrays keep the size 40 they got
    ''' here.
    ''' </summary>
    Dim IPRS(ILVLMX), IOUTS(ILVLMX), ILVLS(ILVLMX) As Integer

    '系全体共通でフォームロード時に実行、プログラムの開始とともに初期値設定
    Private Sub RayTracing4_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Status = 0
        ProcessingSw = 0
        PictureBox1.Refresh()
    End Sub

    '描画コントロールが再描画された時に発生
    Public Sub PictureBox1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim NI As Integer
        Dim StatusV As String
        ' g is valid only during this Paint call, and RT_title draws through it.
        g = e.Graphics

        Select Case Status
            Case 0
                Using RingPen As New Pen(Color.Red, 20)
                    g.DrawEllipse(RingPen, 120, 40, 400, 400)
                End Using
                TextBox1.Text = "タイトル画面作成中．．．"
                TextBox1.Refresh()
                Call RT_title()                   'タイトル画面作成のサブ
                Using TitleFont As New Font("ＭＳゴシック", 24), BigFont As New Font("ＭＳゴシック", 40)
                    g.DrawString("３次元グラフィックス：", TitleFont, Brushes.AntiqueWhite, New PointF(40, 20))
                    g.DrawString("ＲａｙＴｒａｃｉｎｇ", BigFont, Brushes.AntiqueWhite, New PointF(60, 60))
                End Using
                TextBox1.Text = "タイトル画面完了"
                TextBox1.Refresh()
                oldStatus = Status
                Status = 1

            Case Else
                ' ProcessingSw keeps a second render from starting while one runs; the click
                ' handlers check it too.
                If ProcessingSw = 1 Then
                    Exit Select
                End If
                ProcessingSw = 1

                ' ReviewSw = 1 comes from Button1 and redraws the current file with the new view
                ' settings, bypassing the change test.
                Select Case ReviewSw
                    Case 1
                        Try
                            Call RT_main(e)
                        Finally
                            ' A render that throws, as on a bad scene file, still clears the flag.
                            ProcessingSw = 0
                        End Try
                        ReviewSw = 0

                    Case 0
                        StatusV = ListBox1.Text
                        If Len(StatusV) = 0 Then
                            StatusV = " 1, VB01.txt"
                        End If
                        ' Items have the form " 1, VB01.txt". Keeping the first two characters
                        ' leaves " 1", which Val turns into 1, so the number must fill exactly two
                        ' characters.
                        NI = Len(StatusV) - 2
                        NewStatus = Val((StatusV.Remove(2, NI)))
                        ' The scene is drawn only when the selection differs from the last one, or
                        ' for the first render after the title, while oldStatus is still 0.
                        If ((NewStatus <> Status) Or (oldStatus) = 0) Then
                            Try
                                Call RT_main(e)
                            Finally
                                ProcessingSw = 0
                            End Try
                            oldStatus = Status
                            Status = NewStatus
                        Else
                            TextBox1.Text = "違う入力を選択(反転)して下さい→"
                            TextBox1.Refresh()
                        End If
                        ProcessingSw = 0
                End Select
        End Select


    End Sub

    '
    '3次元 タイトル画面
    '
    Public Sub RT_title()
        Dim Alp, R, GN, B As Integer
        Dim rgbX As Color
        Dim GST As Integer
        Dim GS As Integer
        Dim GSX, GSX1, GSY As Single
        'GST : タイトル画面の行番号
        'GS  : タイトル画面の列番号
        For GST = 0 To 479
            TextBox2.Text = Str(GST)
            TextBox2.Refresh()
            R = 240 - GST / 2
            GSY = GST
            For GS = 0 To 639
                GSX = GS
                GSX1 = GSX + 1
                ' Over 640 x 480 every value stays within 0..255: Alp runs 64..224, B 220..60, R
                ' 240..0, and GN peaks at (639*12 + 479*16)/64 ≈ 240.
                Alp = GS / 4 + 64
                B = 220 - GS / 4
                GN = (GS * 12 + GST * 16) / 64
                '矩形関数の色をタイトル画面用のRBG値とする
                rgbX = Color.FromArgb(Alp, R, GN, B)
                Using LinePen As New Pen(rgbX, 1)
                    g.DrawLine(LinePen, GSX, GSY, GSX1, GSY)
                End Using
            Next GS
        Next GST
    End Sub

    '開始ボタンクリック時の処理
    Private Sub JobStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'PictureBox1.Refresh()を実行
        If ProcessingSw = 1 Then
            Exit Sub
        End If
        PictureBox1.Refresh()
    End Sub

    '終了ボタンクリック時の処理
    Private Sub JobEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobEnd.Click
        End
    End Sub

    'データファイルを選択すると視点変更値を0に戻して再描画
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ProcessingSw = 1 Then
            Exit Sub
        End If
        ' A new data file starts from its own viewpoint, with rotation and shift reset to 0.
        TextBox3.Text = "0"
        TextBox3.Refresh()
        TextBox4.Text = "0"
        TextBox4.Refresh()
        PictureBox1.Refresh()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ProcessingSw = 1 Then
            Exit Sub
        End If
        ReviewSw = 1
        PictureBox1.Refresh()
    End Sub


    Public Sub RT_main(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' OUTP flips Y against this bottom row of the 480-pixel box, so IY = 0 is drawn at the
        ' bottom.
        IYSMX = 479
        Try
            Call DATAIN()          'データ入力のサブ
        Finally
            ' This closes the scene file also when its reading fails.
            FileClose()
        End Try
        ' INITPR rewrites object coefficients in place, so it must run exactly once after each
        ' DATAIN.
        Call INITPR()

        ' The image is 2*IXMX1 by 2*IYMX1 pixels, sampled in half-unit steps of screen
        ' coordinates. Example: IXMX1 = 320 gives IXMX = 319 and XMXH = 159.5, so XS runs from
        ' -159.5 to 160 over IX = 0..639.
        IXMX2 = (IXMX1 * 2) - 1
        IYMX2 = (IYMX1 * 2) - 1

        For IY = 0 To IYMX2
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            YS = (IY * 0.5) - YMXH
            ' UL, VL and the view direction are orthonormal, so the squared length of the
            ' unnormalised ray is DD^2 + YS^2 + XS^2. The Y part is computed once per row.
            VNY2 = (DD * DD) + (YS * YS)
            VBX = -DDNX + YS * VLX
            VBY = -DDNY + YS * VLY
            VBZ = -DDNZ + YS * VLZ

            For IX = 0 To IXMX2
                XS = (IX * 0.5) - XMXH
                CX = CXI
                CY = CYI
                CZ = CZI
                VAN = Sqrt(VNY2 + (XS * XS))
                VAX = VBX + XS * ULX
                VAY = VBY + XS * ULY
                ' ULZ is never assigned and stays 0, so the horizontal offset adds nothing to Z.
                VAZ = VBZ
                VX = VAX / VAN
                VY = VAY / VAN
                VZ = VAZ / VAN
                ENERGY = 1
                RD = 0
                GR = 0
                BL = 0
                IPR = -1
                IOUT = 1
                ILVL = 0
                'ray tree traversal function (ILVL counts recursion depth; 0 for primary ray)
                ISTACK = 0
                IPULL = 0
                Do While ISTACK <> 0 Or IPULL = 0
                    If IPULL = 1 Then
                        Call PULL()
                        ISTACK = ISTACK - 1
                    End If
                    IPULL = 1
                    Call CROSS()
                    If ICROSS >= 0 Then
                        Call RAYINT()
                        ' At ILVLMX the hit is still shaded, but no secondary ray starts. IPULL
                        ' stays 1, so the next stacked ray is taken.
                        If ILVL <> ILVLMX Then   'turn off recursing if max levels reached
                            ILVL = ILVL + 1
                            If KSF(IPR) = 1 Then
                                ENERGY = 0
                            ElseIf KSF(IPR) <> 3 Then
                                ENERGY = SREF(IPR) * ENERGY
                                If ENERGY < 0.1 Then
                                    Continue Do
                                End If
                                ' Mirror direction R = V + 2(-V·N)N. With unit V and N, R stays
                                ' unit length.
                                COST = -(VX * NX + VY * NY + VZ * NZ)
                                COS2 = 2 * COST
                                VX = VX + COS2 * NX
                                VY = VY + COS2 * NY
                                VZ = VZ + COS2 * NZ
                                IPULL = 0
                            Else
                                Call RAYST()
                                If IPUSH = 1 Then
                                    ' Increment before PUSH, so entries live at 1..ISTACK and PULL
                                    ' reads the same slot back.
                                    ISTACK = ISTACK + 1
                                    Call PUSH()
                                End If
                            End If
                        End If
                    End If
                Loop

                ' Channels sum ambient, diffuse, highlight and every secondary ray, so they can
                ' exceed 255. The cap keeps FromArgb in range.
                If RD > 255 Then
                    RD = 255
                End If
                If GR > 255 Then
                    GR = 255
                End If
                If BL > 255 Then
                    BL = 255
                End If
                IRED(IX) = RD
                IGRN(IX) = GR
                IBLU(IX) = BL
                Call OUTP(e)
            Next IX
        Next IY

        TextBox1.Text = ListBox1.Text + "演算・表示完了"
        TextBox1.Refresh()

    End Sub

    '
    'データの入力及び行列データの作成
    '
    Public Sub DATAIN()
        Dim IF1 As Integer
        Dim INUM As String, NI As Integer
        Dim Load As String
        IF1 = FreeFile()
        '必要なファイル番号を取得し、変数に格納
        INUM = ListBox1.Text
        If Len(INUM) = 0 Then
            INUM = " 1, VB01.txt"
        End If
        NI = Len(INUM) - 2
        NewStatus = Val((INUM.Remove(2, NI)))
        TextBox1.Text = INUM + "入力、演算中"
        TextBox1.Refresh()

        ' Dropping the first four characters leaves the file name, which is resolved against the
        ' current directory.
        Load = INUM.Remove(0, 4)      'ロードファイル名の抽出
        FileOpen(IF1, Load, OpenMode.Input)  'ファイルを開く

        ' 計算データ入力
        Input(IF1, RX)    'RX, RY, RZ: 視点位置
        Input(IF1, RY)
        Input(IF1, RZ)

        'VPNAX,VPNAY,VPNAZ: 視線逆方向ベクトル成分
        Input(IF1, VPNAX)
        Input(IF1, VPNAY)
        Input(IF1, VPNAZ)

        Input(IF1, D)     'D : 視点-注視点距離
        'WDU : 画面幅
        Input(IF1, WDU)

        'IXMX1, IYMX1 : 画像の幅の1/2, 1/2
        Input(IF1, IXMX1)
        Input(IF1, IYMX1)

        'NLG    : 光源の数
        Input(IF1, NLG)

        For ILG = 1 To NLG   'ILG  : 光源ループカウンター
            'LGTSX/LGTSY/LGTSZ: ILG 番目の光源ベクトルの成分値
            Input(IF1, LGTSX)
            Input(IF1, LGTSY)
            Input(IF1, LGTSZ)
            'LGT    : ILG 番目の光源強度
            Input(IF1, LGT)
            ' The file gives the direction toward the light. The negation stored here is the
            ' direction light travels, which RAYINT and SHADOW expect.
            LGX(ILG) = -LGTSX
            LGY(ILG) = -LGTSY
            LGZ(ILG) = -LGTSZ
            LGA(ILG) = LGT
        Next ILG

        Input(IF1, ILVLMX)
        Input(IF1, KPRP)
        IPR = 0
        'IPRMX : 物体数
        Do While (KPRP <> -1)  'KPRP : 入力行列の物体の種類、　-1:物体が無い場合
            IPR = IPR + 1
            KPR(IPR) = KPRP
            'KSF : 入力: 反射処理 1:反射なし 2:一定反射 3:屈折・透過
            Input(IF1, KSF(IPR))
            'CAMB : 入力:環境光反射係数 0～1,  CDIFF : 入力:乱反射係数 0～1
            Input(IF1, CAMB(IPR))
            Input(IF1, CDIFF(IPR))
            'SREF : 入力:正反射係数 0～1
            Input(IF1, SREF(IPR))
            'ILGT : 入力: 鏡面ハイライトの強さ  "0": 鏡面ハイライト無し
            Input(IF1, ILGT(IPR))
            'KPLGT: 入力: 鏡面ハイライトの指数
            Input(IF1, KPLGT(IPR))
            'RFRIND:入力:屈折率 空気中 "1"   水中 "1.34"   ガラス "1.5～"
            Input(IF1, RFRIND(IPR))
            'CTRNSP : 入力: 透過率 0～1
            Input(IF1, CTRNSP(IPR))
            'KTX : 入力: 模様 "0":無し "1":格子 "2":縞 "3":螺旋
            Input(IF1, KTX(IPR))
            'DTX : 入力: 模様の大きさ
            Input(IF1, DTX(IPR))
            'ISGP: 入力: 面の向き(符号)
            Input(IF1, ISGP(IPR))
            'AP,BP,CP : 入力: 物体の形状係数
            Input(IF1, AP(IPR))
            Input(IF1, BP(IPR))
            Input(IF1, CP(IPR))
            'XM,YM,ZM : 入力: 物体中心 xyz座標
            Input(IF1, XM(IPR))
            Input(IF1, YM(IPR))
            Input(IF1, ZM(IPR))
            'IR,IG,IB :入力: 物体色 Red Green Blue
            Input(IF1, IR(IPR))
            Input(IF1, IG(IPR))
            Input(IF1, IB(IPR))
            'DGX, DGY, DGZ : 入力: 回転角(度)
            If KPRP > 20 Then
                Input(IF1, DGX(IPR))
                Input(IF1, DGY(IPR))
                Input(IF1, DGZ(IPR))
            End If
            Input(IF1, KPRP)
        Loop

        IPRMX = IPR
        ' AND グループの読込
        Input(IF1, MB)
        IOR = 0
        ' Each AND group is a list of object numbers closed by -1, and a -1 in place of a first
        ' member ends all groups. A hit on one member counts only inside all other members of its
        ' group.
        Do While (MB <> -1)
            'read the list of and objects.
            IOR = IOR + 1
            MA = MB
            IAND = 0
            Do While (MA <> -1)
                IAND = IAND + 1
                MAND(IOR, IAND) = MA
                Input(IF1, MA)
            Loop
            IANDMX(IOR) = IAND
            '   next or-group object
            Input(IF1, MB)
        Loop
        IORMX = IOR

        ' バウンディングボリューム(OR グループ)の読込
        Input(IF1, MB)
        IBV = 0
        ' Each set is a bounding object number, then the AND group numbers it holds, closed by -1.
        ' An MBV of 99 or more means no bounding test, and CROSS always scans that set.
        Do While (MB <> -1)
            IBV = IBV + 1
            MBV(IBV) = MB
            'read it in
            Input(IF1, MA)
            IORB = 0
            Do While (MA <> -1)
                IORB = IORB + 1
                'read in next member or object
                MOR(IBV, IORB) = MA
                Input(IF1, MA)
            Loop
            IORBMX(IBV) = IORB
            'get next bounding volume
            Input(IF1, MB)
        Loop
        IBVMX = IBV
        FileClose(IF1)

    End Sub

    '
    'サブルーチン初期値設定
    '
    Public Sub INITPR()
        Dim RotRad, RotCos, RotSin As Double
        ' IPR is the loop counter because INITR reads the current object through it.
        For IPR = 1 To IPRMX
            KPRP = KPR(IPR)
            ' KPR drops to 1..4 and IROTP keeps the rotation flag. This rewrites data in place, so
            ' it must not run twice on one read.
            If (KPRP > 20) Then
                IROTP(IPR) = 1
                KPR(IPR) = KPRP - 20
            Else
                IROTP(IPR) = 0
            End If
            Select Case (KPR(IPR))
                Case 1       'plane 平面
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Plane coefficients become a unit normal. A negative ISGP reverses the normal
                    ' and is then set to 1, so every plane ends with ISGP = 1.
                    N_PL = 1 / Sqrt((A * A) + (B * B) + (C * C))
                    If ISGP(IPR) < 0 Then
                        ISGP(IPR) = 1
                        N_PL = -N_PL
                    End If
                    AP(IPR) = A * N_PL
                    BP(IPR) = B * N_PL
                    CP(IPR) = C * N_PL
                Case 3, 4       '楕円体・二次曲面
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' A semi-axis a becomes sign(a)/a^2, the coefficient of x^2/a^2 + ... = 1.
                    ' Example: 2 gives 0.25, and -2 gives -0.25 for a hyperbolic axis. A zero
                    ' entry stays 0.
                    If A Then
                        AP(IPR) = Sign(A) / (A * A)
                    End If
                    If B Then
                        BP(IPR) = Sign(B) / (B * B)
                    End If
                    If C Then
                        CP(IPR) = Sign(C) / (C * C)
                    End If
                    ' Rotation has to follow the conversion, because INITR mixes the converted
                    ' coefficients.
                    If IROTP(IPR) = 1 Then
                        Call INITR()
                    End If
            End Select
        Next IPR

        'RotTh: 視点の右方回転角  ShiftDz: 視点の上下移動
        '画面上の視点の上下移動(ShiftDz)と左右回転(RotTh)を直接視点位置(VPNAX, VPNAY, VPNAZ)と
        '視線ベクトル(RX, RY, RZ)との関係に変換する。
        RotRight = TextBox3.Text
        ShiftUp = TextBox4.Text
        'Val関数は文字列値を数値変換する
        RotTh = Val(RotRight)
        ' Rotation is clamped to ±180 degrees and applied about the Z axis to VPNA. DATAIN rereads
        ' VPNA for every render, so rotation is relative to the file, not cumulative.
        If Abs(RotTh) > 180 Then
            RotTh = 180 * Sign(RotTh)
        End If
        'Microsoft Visual Basicの三角関数は、角度を弧度法で指定しなければならない。
        'Cos,Sin,Tan,Atan関数はラジアンで渡し、返す値もラジアンでなければならない。
        RotRad = RotTh / 180 * PI
        RotCos = Cos(RotRad)
        RotSin = Sin(RotRad)
        VPNX = VPNAX * RotCos - VPNAY * RotSin
        VPNY = VPNAX * RotSin + VPNAY * RotCos
        VPNAX = VPNX
        VPNAY = VPNY

        ' TextBox4 is in percent of the viewing distance, so 30 becomes 0.3. It is clamped to
        ' ±0.5.
        ShiftDz = Val(ShiftUp) / 100
        If Abs(ShiftDz) > 0.5 Then
            ShiftDz = 0.5 * Sign(ShiftDz)
        End If
        D_org = D

        'VPNAに入力されるベクトルから単位ベクトルを求める
        VPNN = Sqrt(VPNAX * VPNAX + VPNAY * VPNAY + VPNAZ * VPNAZ)
        VPNX = VPNAX / VPNN
        VPNY = VPNAY / VPNN
        VPNZ = VPNAZ / VPNN
        ' Adding ShiftDz to Z of the unit vector and scaling D by the new length keeps the eye's
        ' horizontal offset and raises it by D*ShiftDz. Example: D = 100, vector (1,0,0) and
        ' ShiftDz = 0.5 give VPNN ≈ 1.118 and D ≈ 111.8, so the eye offset is (100, 0, 50).
        VPNN = Sqrt(VPNX * VPNX + VPNY * VPNY + (VPNZ + ShiftDz) ^ 2)
        D = D * VPNN
        VPNX = VPNX / VPNN
        VPNY = VPNY / VPNN
        VPNZ = (VPNZ + ShiftDz) / VPNN

        '視線ベクトルが鉛直(VPNX = VPNY = 0)の場合は画面の水平方向が定まらないため、別に設定する
        If (VPNX = 0) And (VPNY = 0) Then
            ULX = Sign(VPNZ)
            ULY = 0
            VLX = 0
            VLY = 1
            VLZ = 0
        Else
            'ULX,ULY : 画面の横方向単位ベクトル、VLX,VLY,VLZ : 画面の縦方向単位ベクトル
            EZ = Sqrt(VPNX * VPNX + VPNY * VPNY)
            ULX = -VPNY / EZ       'X - unit vector parallel to the image draw plane
            ULY = VPNX / EZ
            VLX = -VPNZ * ULY
            VLY = VPNZ * ULX
            VLZ = EZ
        End If

        'IXMX,IYMX : 画像の幅の1/2-1, 1/2-1
        IXMX = IXMX1 - 1
        IYMX = IYMX1 - 1

        'DD : 視点-視線-描画面間距離 、FX:距離/半画面座標間距離
        FX = IXMX / WDU
        DD = D * FX
        'CXI, CYI, CZI : 視点位置のXYZ座標
        CXI = RX + D * VPNX
        CYI = RY + D * VPNY
        CZI = RZ + D * VPNZ
        DDNX = DD * VPNX
        DDNY = DD * VPNY
        DDNZ = DD * VPNZ
        XMXH = IXMX / 2
        YMXH = IYMX / 2
        'lighting initialization
        For ILG = 1 To NLG
            LAX = LGX(ILG)
            LAY = LGY(ILG)
            LAZ = LGZ(ILG)
            LAN = Sqrt(LAX * LAX + LAY * LAY + LAZ * LAZ)
            LXA(ILG) = LAX / LAN
            LYA(ILG) = LAY / LAN
            LZA(ILG) = LAZ / LAN
        Next ILG
        ' Both tolerances scale with the scene width. EPS2 rejects hits too close to the ray
        ' start. EPS1 moves the stored hit point slightly past the surface.
        EPS1 = WDU * 1.0E-05
        EPS2 = WDU * 2.0E-05
    End Sub

    '
    'サブルーチン回転
    '
    Public Sub INITR()
        DGR = 0.0174533!
        THX = DGX(IPR) * DGR
        THY = DGY(IPR) * DGR
        THZ = DGZ(IPR) * DGR
        CSX = Cos(THX)
        CSY = Cos(THY)
        CSZ = Cos(THZ)
        SNX = Sin(THX)
        SNY = Sin(THY)
        SNZ = Sin(THZ)
        ' U, V and N are the object's rotated axis vectors built from the X, Y and Z angles. VAX,
        ' VAY and VAZ are shared with RT_main, which reassigns them for every pixel before use.
        UAX = CSY * CSZ
        UAY = CSY * SNZ
        UAZ = -SNY
        VAX = SNX * SNY * CSZ - CSX * SNZ
        VAY = SNX * SNY * SNZ + CSX * CSZ
        VAZ = SNX * CSY
        NAX = CSX * SNY * CSZ + SNX * SNZ
        NAY = CSX * SNY * SNZ - SNX * CSZ
        NAZ = CSX * CSY
        A = AP(IPR)
        B = BP(IPR)
        C = CP(IPR)
        ' diag(A,B,C) in the rotated axes becomes a full symmetric matrix. AP..CP hold its
        ' diagonal, and AXYP, AYZP and AZXP hold the cross terms used by CROSSP, INSIDE and
        ' NORMAL.
        AP(IPR) = UAX * UAX * A + VAX * VAX * B + NAX * NAX * C
        BP(IPR) = UAY * UAY * A + VAY * VAY * B + NAY * NAY * C
        CP(IPR) = UAZ * UAZ * A + VAZ * VAZ * B + NAZ * NAZ * C
        AXYP(IPR) = UAX * UAY * A + VAX * VAY * B + NAX * NAY * C
        AYZP(IPR) = UAY * UAZ * A + VAY * VAZ * B + NAY * NAZ * C
        AZXP(IPR) = UAZ * UAX * A + VAZ * VAX * B + NAZ * NAX * C
    End Sub

    '
    'サブルーチン 複合交点
    '
    Public Sub CROSS()
        '   Description: The ray in global var: cx,cy,cz,vx,vy,vz
        '      is intersected with all members of the scene tree which
        '      contains all objects and is traversed top down.
        '      The var IOUT=1 tells if the point is outside or inside.

        '   Scan the objects for the closest intersection of the ray.
        TMN = 10000000000.0!
        For IBV = 1 To IBVMX ' *** loop thru the bounding volumes or sets
            IPRA = MBV(IBV)
            'IF this is a simple bounding object (code < 99), skip the set
            'when the ray misses it from outside or hits it farther than the closest hit.
            If IPRA < 99 Then
                Call CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    Call INSIDE()
                    If INSD < 0 Then
                        Continue For
                    End If
                ElseIf T >= TMN Then
                    Continue For
                End If
            End If
            For IORB = 1 To IORBMX(IBV)   ' *** special test loop
                IOR = MOR(IBV, IORB)        ' *** set pointer (used in crossp(),inside())
                For IAND = 1 To IANDMX(IOR)   ' *** loop thru the and group objects
                    IPRA = MAND(IOR, IAND)      ' *** set pointer (used in crossp(),inside())
                    ' The surface just hit is skipped when it is a plane or box with outward
                    ' orientation that does not refract. A ray leaving it outward cannot meet it
                    ' again, so skipping avoids a false self-hit.
                    If (IPRA = IPR) And (ISGP(IPRA) > 0) And (KPR(IPRA) < 3) And _
                       (KSF(IPRA) <> 3) Then
                        '   do nothing
                    Else
                        Call CROSSP()
                        If ICROSS >= 0 Then
                            ' TIN lies slightly past T, which keeps the INSIDE test off the
                            ' boundary of the surface just hit.
                            TIN = T + EPS1
                            If TIN >= TMN Then GoTo cont_and
                            XIN = VX * TIN + CX
                            YIN = VY * TIN + CY
                            ZIN = VZ * TIN + CZ
                            'see if we're inside or outside of the other and
                            'objects, if outside any of them then don't
                            'use this t(in).
                            If (KSF(IPRA) = 3) And IOUT = -1 Then
                            Else
                                For IANDB = 1 To IANDMX(IOR)    ' *** special operator loop
                                    If IANDB <> IAND Then
                                        IPRB = MAND(IOR, IANDB)   ' *** set pointer (used in inside())
                                        Call INSIDE()
                                        If INSD < 0 Then GoTo cont_and
                                    End If
                                Next IANDB
                            End If
                            TMN = TIN               ' *** new closest disance and ...
                            CX1 = XIN
                            CY1 = YIN
                            CZ1 = ZIN
                            IPRX = IPRA             ' *** ... represented object
                            ISBOXX = ISBOX
                        End If
                    End If
cont_and:
                Next IAND
            Next IORB
        Next IBV 'get next bounded object cluster

        If TMN = 10000000000.0! Then
            ICROSS = -1
            Exit Sub
        Else
            ICROSS = 1
        End If

        ' IPR and ISBOX change only on a hit; after a miss they keep the previous surface.
        IPR = IPRX
        ISBOX = ISBOXX

    End Sub

    '
    'サブルーチン 複合交点 Child
    '
    Public Sub CROSSP()
        'the ray in global cx,cy,cz,vx,vy,vz is intersected with object IPRA.
        'IROTP: This global set true in INITPR(), if object is inclined.
        'CROSSP() sets T (distance to the crossing) and ICROSS (-1: no crossing).
        'CROSSP() leaves global CX,CY,CZ,VX,VY,VZ unchanged.
        CMX = CX - XM(IPRA)
        CMY = CY - YM(IPRA)
        CMZ = CZ - ZM(IPRA)
        'KPR(IPRA) object type code,  =1 plane,  =2 box,  =3 ellipsoid,  =4 quadric
        '
        A = AP(IPRA)
        B = BP(IPRA)
        C = CP(IPRA)
        ISGO = ISGP(IPRA) * IOUT
        ICROSS = 1
        Select Case KPR(IPRA)
            Case 1
                ' Plane: with unit normal n = (A,B,C) through the centre, t = (CM·n)/(-V·n). VN <=
                ' 0 means the ray runs parallel to the oriented plane or meets its back, and that
                ' counts as no hit. ISGO appears in both VN and T and cancels in T.
                VN = -(VX * A + VY * B + VZ * C) * ISGO
                If VN <= 0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                T = (CMX * A + CMY * B + CMZ * C) / VN * ISGO
                If T <= EPS2 Then
                    ICROSS = -1
                    Exit Sub
                End If
                '
                'RAY-BOX INTERSECTION MODULE
                'INPUT: CMX,CMY,CMZ (ray start relative to box center), A,B,C (half sides),
                '       VX,VY,VZ (ray direction) and ISGO
                'OUTPUT: T (distance to the crossing face), ISBOX (face axis)
            Case 2
                ' Box: for each axis take the face a ray from outside meets first (inside, ISGO
                ' takes the far face). Accept it if the point lies within the other two half
                ' sides; otherwise try the next axis. A zero direction component skips that axis.
                If VX = 0 Then GoTo 1
                SGVX = ISGO * Sign(VX)
                If SGVX > 0 Then
                    T = (-CMX - A) / VX
                Else
                    T = (-CMX + A) / VX
                End If
                If Abs(VY * T + CMY) > B Then GoTo 1
                If Abs(VZ * T + CMZ) > C Then GoTo 1
                If T > EPS2 Then
                    ISBOX = 1
                    Exit Sub
                Else
                    ICROSS = -1
                    Exit Sub
                End If
1:              If VY = 0 Then GoTo 2
                SGVY = ISGO * Sign(VY)
                If SGVY > 0 Then
                    T = (-CMY - B) / VY
                Else
                    T = (-CMY + B) / VY
                End If
                If Abs(VX * T + CMX) > A Then GoTo 2
                If Abs(VZ * T + CMZ) > C Then GoTo 2
                If T > EPS2 Then
                    ISBOX = 2
                    Exit Sub
                Else
                    ICROSS = -1
                    Exit Sub
                End If
2:              If VZ = 0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                SGVZ = ISGO * Sign(VZ)
                If SGVZ > 0 Then
                    T = (-CMZ - C) / VZ
                Else
                    T = (-CMZ + C) / VZ
                End If
                If Abs(VX * T + CMX) > A Then GoTo 3
                If Abs(VY * T + CMY) > B Then GoTo 3
                If T > EPS2 Then
                    ISBOX = 3
                Else
                    ICROSS = -1
                End If
                Exit Sub
3:              ICROSS = -1
            Case 3
                ' Ellipsoid: putting P = C + tV into the form P·M·P = 1 gives AC t^2 + 2 BC t + CC
                ' = 0. BC is half the linear coefficient, so DC is a quarter of the discriminant.
                AC = VX * VX * A + VY * VY * B + VZ * VZ * C
                BC = CMX * VX * A + CMY * VY * B + CMZ * VZ * C
                CC = CMX * CMX * A + CMY * CMY * B + CMZ * CMZ * C - 1
                If IROTP(IPRA) Then 'if rotation: add the cross terms
                    AXY = AXYP(IPRA)
                    AYZ = AYZP(IPRA)
                    AZX = AZXP(IPRA)
                    AC = AC + 2 * (VX * VY * AXY + VY * VZ * AYZ + VZ * VX * AZX)
                    BC = BC + (CMX * VY + CMY * VX) * AXY + _
                         (CMY * VZ + CMZ * VY) * AYZ + _
                         (CMZ * VX + CMX * VZ) * AZX
                    CC = CC + 2 * (CMX * CMY * AXY + CMY * CMZ * AYZ + _
                                   CMZ * CMX * AZX)
                End If
                ' A ray along a left-out axis, as along a cylinder, gives AC = 0 and meets no wall.
                DC = BC * BC - AC * CC
                If DC < 0 Or AC = 0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                '   choose the root by the side of the surface
                If ISGO > 0 Then
                    T = (-BC - Sqrt(DC)) / AC
                Else
                    T = (-BC + Sqrt(DC)) / AC
                End If
                If T <= EPS2 Then
                    ICROSS = -1
                    Exit Sub
                End If
            Case 4
                ' Quadric: the same equation without the -1 term, so the surface is P·M·P = 0
                ' through its centre. The terms are summed in Double and rounded back to Single
                ' afterwards.
                VXdbl = VX
                VYdbl = VY
                VZdbl = VZ
                CMXdbl = CMX
                CMYdbl = CMY
                CMZdbl = CMZ
                Adbl = A
                Bdbl = B
                C_dbl = C
                ACdbl = VXdbl * VXdbl * Adbl + VYdbl * VYdbl * Bdbl + VZdbl * VZdbl * C_dbl
                BCdbl = CMXdbl * VXdbl * Adbl + CMYdbl * VYdbl * Bdbl + CMZdbl * VZdbl * C_dbl
                CCdbl = CMXdbl * CMXdbl * Adbl + CMYdbl * CMYdbl * Bdbl + CMZdbl * CMZdbl * C_dbl
                If IROTP(IPRA) Then
                    AXYdbl = AXYP(IPRA)
                    AYZdbl = AYZP(IPRA)
                    AZXdbl = AZXP(IPRA)
                    ACdbl = ACdbl + 2 * (VXdbl * VYdbl * AXYdbl + VYdbl * VZdbl * AYZdbl + VZdbl * VXdbl * AZXdbl)
                    BCdbl = BCdbl + (CMXdbl * VYdbl + CMYdbl * VXdbl) * AXYdbl + (CMYdbl * VZdbl + CMZdbl * VYdbl) * AYZdbl + (CMZdbl * VXdbl + CMXdbl * VZdbl) * AZXdbl
                    CCdbl = CCdbl + 2 * (CMXdbl * CMYdbl * AXYdbl + CMYdbl * CMZdbl * AYZdbl + CMZdbl * CMXdbl * AZXdbl)
                End If
                AC = ACdbl
                BC = BCdbl
                CC = CCdbl
                ' AC = 0 leaves the linear equation 2 BC t + CC = 0. When BC is also 0 the ray has
                ' no crossing.
                If AC <> 0 Then
                    DCdbl = BCdbl * BCdbl - ACdbl * CCdbl
                    DC = DCdbl
                    If DC < 0 Then
                        ICROSS = -1
                        Exit Sub
                    End If
                    If ISGO > 0 Then
                        T = (-BC - Sqrt(DC)) / AC
                    Else
                        T = (-BC + Sqrt(DC)) / AC
                    End If
                    If T <= EPS2 Then
                        ICROSS = -1
                        Exit Sub
                    End If
                ElseIf BC <> 0 Then
                    T = -CC / (2 * BC)
                    If T <= EPS2 Then
                        ICROSS = -1
                        Exit Sub
                    End If
                Else
                    ICROSS = -1
                    Exit Sub
                End If
        End Select
    End Sub

    '
    'サブルーチン 物体内部検証
    '
    Public Sub INSIDE()
        ' INSD > 0 puts the point XIN..ZIN on the solid side of object IPRB and INSD < 0 outside
        ' it. INSD = 0 on the surface, which CROSS treats as not outside. For a plane the solid
        ' side is opposite the normal.
        CMX = XIN - XM(IPRB)
        CMY = YIN - YM(IPRB)
        CMZ = ZIN - ZM(IPRB)
        ISG = ISGP(IPRB)
        Select Case KPR(IPRB)
            Case 1       'plane
                INSD = -Sign(AP(IPRB) * CMX + BP(IPRB) * CMY + CP(IPRB) * CMZ)
                Exit Sub
            Case 2       'box
                ' A negative ISG makes the outside of the box the solid.
                INSD = -ISG
                If Abs(CMX) > AP(IPRB) Then Exit Sub
                If Abs(CMY) > BP(IPRB) Then Exit Sub
                If Abs(CMZ) > CP(IPRB) Then Exit Sub
                INSD = ISG
                Exit Sub
            Case 3       'ellipsoid
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) + _
                        CMZ * CMZ * CP(IPRB) - 1
                If IROTP(IPRB) Then
                    FINSD = FINSD + 2 * (CMX * CMY * AXYP(IPRB) + _
                            CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                End If
            Case 4       'quadric
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) + CMZ * CMZ * CP(IPRB)
                If IROTP(IPRB) Then
                    FINSD = FINSD + 2 * (CMX * CMY * AXYP(IPRB) + CMY * CMZ * _
                                         AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                    INSD = -Sign(ISG * FINSD)
                    Exit Sub
                End If
            Case Else
                Exit Sub
        End Select
        INSD = -Sign(ISG * FINSD)
    End Sub

    '
    'サブルーチン 交点
    '
    Public Sub RAYINT()
        'compute ambient, diffuse and specular intensity for current point
        ' INPUT: cx1,cy1,cz1 point on surface
        '        KPR(IPR) surface type
        '        vx,vy,vz incident vector
        '        CAMB(IPR),CDIFF(IPR),SR
        ' OUTPUT: RD,GR,BL accumulated pixel intensity
        CX = CX1
        CY = CY1
        CZ = CZ1
        ' compute surface normal at CX, CY, CZ and store in NX,NY,NZ
        Call NORMAL()

        'apply texture
        If KTX(IPR) Then
            Call TXTR()
        End If

        ' SR is 0 for matte surfaces, SREF for constant reflectors and the Fresnel value from SRTR
        ' for refractors. Here it only scales the highlight.
        If KSF(IPR) = 1 Then
            SR = 0
        ElseIf KSF(IPR) = 2 Then
            SR = SREF(IPR)
        Else
            Call SRTR()
        End If
        ' SRTR computes the normalized intensity or specular reflection given
        ' the indicence ray angle and the material refractivity N.
        ' SR will normally be in the interval 0 to 1.
        ' pick up the ambient light for this pixel and add it to the sum
        IRP = IR(IPR)
        IGP = IG(IPR)
        IBP = IB(IPR)
        AMB = CAMB(IPR) * ENERGY
        RD = RD + AMB * IRP
        GR = GR + AMB * IGP
        BL = BL + AMB * IBP
        ' now compute the diffuse and specular contribution from all the lights
        ' ILG is the light counter in this loop.
        For ILG = 1 To NLG
            LX = LXA(ILG)       '1
            LY = LYA(ILG)
            LZ = LZA(ILG)
            LGT = LGA(ILG)
            COSTH = -(NX * LX + NY * LY + NZ * LZ)   '2
            BRIGHT = 1
            ' A surface facing away from a light gets neither diffuse light nor a highlight from
            ' it.
            If COSTH < 0 Then
                BRIGHT = 0
            Else
                Call SHADOW()
                If BRIGHT = 0 Then GoTo 4
                BRE = LGT * BRIGHT * ENERGY
                'add the diffuse intensity
                DIFF = CDIFF(IPR) * COSTH * BRE  '3
                RD = RD + DIFF * IRP
                GR = GR + DIFF * IGP
                BL = BL + DIFF * IBP
            End If
4:
            'make any specular light contribution to the pixel
            If SR = 0 Then GoTo 6       '4
            If ILGT(IPR) = 0 Then GoTo 6   '5
            If BRIGHT = 0 Then GoTo 6
            'COMPUTE THE BISECTOR-HALF WAY VECTOR HX,HY,HZ
            HAX = -(LX + VX)            '6
            HAY = -(LY + VY)
            HAZ = -(LZ + VZ)
            HAN = Sqrt(HAX * HAX + HAY * HAY + HAZ * HAZ)
            HX = HAX / HAN
            HY = HAY / HAN
            HZ = HAZ / HAN
            COSBT = NX * HX + NY * HY + NZ * HZ
            ' above line computes the cosine of the angle between
            ' the surface normal and the half way vector.  This
            ' value is used here to define the intensity of the
            ' specular highlight reflected to the eye.
            If COSBT > 0 Then
                ' The highlight is added equally to all channels, so it is white whatever the
                ' object colour. Example: SR = 0.04, COSBT = 0.9, KPLGT = 10, BRE = 1 and ILGT =
                ' 255 give about 3.6.
                HL = SR * (COSBT ^ KPLGT(IPR)) * BRE * ILGT(IPR)
                RD = RD + HL
                GR = GR + HL
                BL = BL + HL
            End If
6:
        Next ILG
    End Sub

    '
    'サブルーチン 法線ベクトル
    '
    Public Sub NORMAL()
        'Input: IPR, CX, CY, CZ point on surface
        'This module computes NX, NY, NZ normal to surface in global variables
        ' METHOD: Find NX,NY,NZ based on function ax2+by2+cz2+dxy+eyz+fzx-1=0
        '         by taking the partial derivates with respect to x,y, and z
        ISGO = ISGP(IPR) * IOUT
        CMX = CX - XM(IPR)
        CMY = CY - YM(IPR)
        CMZ = CZ - ZM(IPR)
        Select Case KPR(IPR)
            Case 1
                NX = ISGO * AP(IPR)
                NY = ISGO * BP(IPR)
                NZ = ISGO * CP(IPR)
            Case 2
                Select Case ISBOX
                    Case 1
                        NX = -Sign(VX)
                        NY = 0
                        NZ = 0
                    Case 2
                        NX = 0
                        NY = -Sign(VY)
                        NZ = 0
                    Case 3
                        NX = 0
                        NY = 0
                        NZ = -Sign(VZ)
                End Select
            Case 3, 4
                NAX = CMX * AP(IPR)
                NAY = CMY * BP(IPR)
                NAZ = CMZ * CP(IPR)
                If IROTP(IPR) Then
                    AXY = AXYP(IPR)
                    AYZ = AYZP(IPR)
                    AZX = AZXP(IPR)
                    NAX = NAX + CMY * AXY + CMZ * AZX
                    NAY = NAY + CMZ * AYZ + CMX * AXY
                    NAZ = NAZ + CMX * AZX + CMY * AYZ
                End If
                ' compute surface unit normal
                NAN = Sqrt(NAX * NAX + NAY * NAY + NAZ * NAZ)
                ' A zero gradient, at the centre of a quadric, gives a zero normal instead of a
                ' division by zero.
                If NAN = 0 Then
                    NAN = 1
                End If
                NN = 1 / NAN * ISGO
                NX = NAX * NN
                NY = NAY * NN
                NZ = NAZ * NN

        End Select
    End Sub

    '
    'サブルーチン 陰影
    '
    Public Sub SHADOW()
        ' Trace a ray from the surface point toward the light source.
        ' An opaque object on the way puts the point in shadow (BRIGHT = 0),
        ' a transparent object reduces BRIGHT by its transmittance.
        VXT = VX
        VYT = VY
        VZT = VZ
        ' Lights are directions only, so any blocking hit along the ray counts, with no distance
        ' limit. Shadow rays are tested as from outside. Direction and IOUT are restored at the
        ' end because RAYINT goes on with them.
        VX = -LX
        VY = -LY
        VZ = -LZ
        IOUTA = IOUT
        IOUT = 1
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            If IPRA < 99 Then
                Call CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    Call INSIDE()
                    If INSD < 0 Then
                        Continue For
                    End If
                End If
            End If
            For IORB = 1 To IORBMX(IBV)
                IOR = MOR(IBV, IORB)
                For IAND = 1 To IANDMX(IOR)
                    IPRA = MAND(IOR, IAND)
                    If (IPRA = IPR) And (ISGP(IPRA) > 0) Then
                        '   do nothing
                    Else
                        Call CROSSP()
                        If ICROSS >= 0 Then
                            TIN = T + EPS1
                            XIN = VX * TIN + CX
                            YIN = VY * TIN + CY
                            ZIN = VZ * TIN + CZ
                            For IANDB = 1 To IANDMX(IOR)
                                If IANDB <> IAND Then
                                    IPRB = MAND(IOR, IANDB)
                                    Call INSIDE()
                                    If INSD < 0 Then GoTo cont_shadow
                                End If
                            Next IANDB
                            If KSF(IPRA) <> 3 Then
                                BRIGHT = 0
                                GoTo end_shadow
                            End If
                            ' A transparent blocker passes light reduced by CTRNSP. Exit For
                            ' leaves this AND group, and later blockers reduce the light further.
                            BRIGHT = CTRNSP(IPRA) * BRIGHT
                            Exit For
                        End If
                    End If
cont_shadow:
                Next IAND
            Next IORB
        Next IBV
end_shadow:
        VX = VXT
        VY = VYT
        VZ = VZT
        IOUT = IOUTA
    End Sub

    '
    'サブルーチン 表面処理
    '
    Public Sub TXTR()
        DTXTR = DTX(IPR)
        DTXTR2 = DTXTR * 2
        'ITX : 格子模様の判定用
        ITX = 1
        CMX = CX - XM(IPR)
        CMY = CY - YM(IPR)
        CMZ = CZ - ZM(IPR)
        Select Case KTX(IPR)
            Case 1       'square grid
                ' Grid: the remainder of CMX modulo 2d above d flips the parity, and likewise for
                ' Y. Int rounds down, so negatives follow the pattern: with d = 1, CMX = 1.5 and
                ' CMX = -0.5 both leave 1.5 and flip.
                If CMX - Int(CMX / DTXTR2) * DTXTR2 > DTXTR Then
                    ITX = -ITX
                End If
                If CMY - Int(CMY / DTXTR2) * DTXTR2 > DTXTR Then
                    ITX = -ITX
                End If
                If ITX = 1 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
            Case 2       'circular rings
                ' Bands along Y in six colours. JCOLR is a mask: 4 green, 2 red, 1 blue. Mod keeps
                ' the sign, so a negative band is shifted into 1..6: CMY = -0.5 with d = 1 gives
                ' 0, then 6 (green and red).
                JCOLR = (Int(CMY / DTXTR)) Mod 6 + 1
                If JCOLR <= 0 Then JCOLR = JCOLR + 6
                IR(IPR) = 0
                IG(IPR) = 0
                IB(IPR) = 0
                If JCOLR >= 4 Then
                    IG(IPR) = 255
                    JCOLR = JCOLR - 4
                End If
                If JCOLR >= 2 Then
                    IR(IPR) = 255
                    JCOLR = JCOLR - 2
                End If
                If JCOLR = 1 Then IB(IPR) = 255
            Case 3       'spiral texture vary with Z
                If CMX <> 0 Then
                    TH = Atan(CMY / CMX)
                Else
                    TH = Sign(CMY) * 1.5708
                End If
                If CMX < 0 Then TH = TH + 3.14159
                If TH < 0 Then TH = TH + 6.28318
                ' The band parity shifts with Z and with the angle around Z, eight stripes per
                ' turn, which forms a spiral.
                If Abs(Int(CMZ / DTXTR - 8 * TH / 6.28318) Mod 2) = 0 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
        End Select
    End Sub

    '
    'サブルーチン 鏡面反射
    '
    Public Sub SRTR()
        'compute the specular component of reflection
        'INPUT:   vx,vy,vz, nx,ny,nz
        'OUTPUT:  SR, TR
        N = RFRIND(IPR)
        If IOUT = -1 Then N = 1 / N
        COST = -(VX * NX + VY * NY + VZ * NZ)
        NCP2 = N * N + COST * COST - 1
        ' NCP2 <= 0 is total internal reflection, so all energy reflects. NCOSP is not updated
        ' then, but TR = 0 makes RAYST return before it uses NCOSP.
        If NCP2 <= 0 Then
            SR = 1
            TR = 0
            Exit Sub
        End If
        ' Example at normal incidence with N = 1.5: COST = 1 and NCOSP = 1.5, so SA = SB = 0.04,
        ' SR = 0.04 and TR = 0.96.
        NCOSP = Sqrt(NCP2)
        SA = ((COST - NCOSP) / (COST + NCOSP)) ^ 2
        N2COST = N * N * COST
        SB = ((N2COST - NCOSP) / (N2COST + NCOSP)) ^ 2
        SR = (SA + SB) / 2
        TR = 1 - SR
    End Sub

    '
    'サブルーチン 反射ベクトル
    '
    Public Sub RAYST()
        ' compute reflected and refraction ray as directed line segments
        '  INPUT:  vx,vy,vz, nx,ny,nz, SR, TR
        ' OUTPUT:  vx,vy,vz reflected ray, PX,PY,PZ refracted ray
        ENGYA = ENERGY
        VXA = VX
        VYA = VY
        VZA = VZ
        ' The reflected ray continues as the current ray only with at least 0.1 energy.
        ENERGY = SR * ENGYA
        If Not (ENERGY < 0.1) Then
            COS2 = 2 * COST
            VX = VX + COS2 * NX
            VY = VY + COS2 * NY
            VZ = VZ + COS2 * NZ
            IPULL = 0
        End If
        IPUSH = 0
        ENGYP = TR * ENGYA
        If ENGYP < 0.1 Then Exit Sub
        ' Vector form of Snell's law: (V + (COST - N cos t) N)/N, with NCOSP = N cos t. Unit V and
        ' N give a unit P. The refracted ray is on the other side of the surface, so IOUT flips.
        CPW = COST - NCOSP
        PX = (VXA + CPW * NX) / N
        PY = (VYA + CPW * NY) / N
        PZ = (VZA + CPW * NZ) / N
        IOUTT = -IOUT
        IPUSH = 1
    End Sub

    '
    'サブルーチン プッシュ
    '
    Public Sub PUSH()
        ' Saves the refracted ray with its own origin, surface, medium flag and depth, so PULL
        ' restores it exactly.
        SCX(ISTACK) = CX
        SCY(ISTACK) = CY
        SCZ(ISTACK) = CZ
        SVX(ISTACK) = PX
        SVY(ISTACK) = PY
        SVZ(ISTACK) = PZ
        SENGY(ISTACK) = ENGYP
        IPRS(ISTACK) = IPR
        IOUTS(ISTACK) = IOUTT
        ILVLS(ISTACK) = ILVL
    End Sub

    '
    'サブルーチン プル
    '
    Public Sub PULL()
        CX = SCX(ISTACK)
        CY = SCY(ISTACK)
        CZ = SCZ(ISTACK)
        VX = SVX(ISTACK)
        VY = SVY(ISTACK)
        VZ = SVZ(ISTACK)
        ENERGY = SENGY(ISTACK)
        IPR = IPRS(ISTACK)
        IOUT = IOUTS(ISTACK)
        ILVL = ILVLS(ISTACK)
    End Sub
    Public Sub OUTP(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim IX2, IY2 As Single
        Dim Alp, R, GN, B As Integer
        Dim rgbX As Color
        g = e.Graphics
        ' A segment 0.1 long draws one pixel. Y is flipped, so IY = 0 is the bottom row.
        IX2 = IX + 0.1
        IY2 = IYSMX - IY + 0.1
        Alp = 255
        R = RD
        GN = GR
        B = BL
        rgbX = Color.FromArgb(Alp, R, GN, B)
        Using LinePen As New Pen(rgbX, 1)
            g.DrawLine(LinePen, IX, IYSMX - IY, IX2, IY2)
        End Using
    End Sub
End Class
