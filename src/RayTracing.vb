' Renders a ray-traced scene into PictureBox1. The Paint handler works as a state machine: it
' draws a ring first, then a gradient title screen, and after that traces the scene file named by
' the selected list-box item. Tracing reads lights, primitives, intersection groups and bounding
' volumes in DATAIN and normalizes them in INITPR. Then, for every pixel, it shoots a ray, finds
' the nearest hit in CROSS and shades it in RAYINT, following reflections directly and refractions
' through a small stack. Every sub exchanges data through form-level fields, so helpers such as
' CROSSP, INSIDE and NORMAL expect IPR, IPRA, IPRB, the ray origin CX..CZ, the direction VX..VZ
' and IOUT to be set by their caller, and they overwrite shared scratch fields such as CMX, A, B,
' C and T.
Imports System.Drawing.Drawing2D
Imports System.Math
Public Class RayTracing
    ''' <summary>
    ''' Graphics of the paint event in progress; RT_title and OUTP draw through it, so it is only
    ''' meaningful while PictureBox1_Paint runs.
    ''' </summary>
    Dim g As Graphics
    ''' <summary>
    ''' Paint state: -1 before the ring, 0 before the title, and afterwards the number of the scene
    ''' last rendered, taken from the first two characters of its list entry.
    ''' </summary>
    Dim Status As Integer
    ''' <summary>
    ''' Previous Status; it is still 0 right after the title, which forces the first trace even when
    ''' the selected scene number equals the current Status of 1.
    ''' </summary>
    Dim oldStatus As Integer
    Dim NewStatus As Integer
    ''' <summary>
    ''' Set to 1 while the Paint handler's last branch runs, so a repaint in that time returns at
    ''' once instead of starting a second trace.
    ''' </summary>
    Dim ProcessingSw As Integer = 0

    'Light
    Dim ILGMX As Integer = 20
    ''' <summary>
    ''' Lights use indices 1 to NLG. LGX..LGZ hold each file direction negated, LGA holds its
    ''' intensity, and LXA..LZA hold the same negated direction scaled to unit length by INITPR.
    ''' </summary>
    Dim LGX(ILGMX) As Single
    Dim LGY(ILGMX) As Single
    Dim LGZ(ILGMX) As Single
    Dim LGA(ILGMX) As Single
    Dim LXA(ILGMX) As Single
    Dim LYA(ILGMX) As Single
    Dim LZA(ILGMX) As Single

    'Physics
    Dim IPMD As Integer = 20
    ''' <summary>
    ''' Per-primitive data, indices 1 to IPRMX in file order. KPR is the shape (1 plane, 2 box, 3
    ''' quadric with constant -1, 4 quadric with no constant) after INITPR strips the +20 rotation
    ''' marker. KSF is the surface kind: 1 stops the ray, 2 reflects only, 3 reflects and refracts.
    ''' </summary>
    Dim KPR(IPMD) As Integer
    Dim KSF(IPMD) As Integer
    Dim CAMB(IPMD) As Single
    Dim CDIFF(IPMD) As Single
    Dim SREF(IPMD) As Single
    Dim ILGT(IPMD) As Integer
    Dim KPLGT(IPMD) As Integer
    Dim RFRIND(IPMD) As Single
    Dim CTRNSP(IPMD) As Single
    Dim DTX(IPMD) As Single
    Dim KTX(IPMD) As Integer
    Dim ISGP(IPMD) As Integer
    Dim IROTP(IPMD) As Integer
    ''' <summary>
    ''' Shape coefficients: a unit normal for planes, half-extents for boxes, and for quadrics the
    ''' axis coefficients Sign(a)/a^2 derived by INITPR, replaced by rotated diagonal terms when
    ''' IROTP is 1.
    ''' </summary>
    Dim AP(IPMD) As Single
    Dim BP(IPMD) As Single
    Dim CP(IPMD) As Single
    Dim DGX(IPMD) As Single
    Dim DGY(IPMD) As Single
    Dim DGZ(IPMD) As Single
    ''' <summary>
    ''' Off-diagonal quadric terms, set only for rotated quadrics; each enters the quadratic form
    ''' doubled.
    ''' </summary>
    Dim AXYP(IPMD) As Single
    Dim AYZP(IPMD) As Single
    Dim AZXP(IPMD) As Single
    Dim XM(IPMD) As Single
    Dim YM(IPMD) As Single
    Dim ZM(IPMD) As Single
    Dim IR(IPMD) As Integer
    Dim IG(IPMD) As Integer
    Dim IB(IPMD) As Integer
    Dim IOMD As Integer = IPMD
    Dim IAMD As Integer = 10
    Dim IBMD As Integer = 10
    Dim IOBMD As Integer = IPMD
    ''' <summary>
    ''' MAND(group, k) lists the primitives of an intersection group; a surface point of one member
    ''' counts only where it lies inside every other member. IANDMX holds each group's member count.
    ''' </summary>
    Dim MAND(IOMD, IAMD) As Integer
    Dim IANDMX(IOMD) As Integer
    ''' <summary>
    ''' MBV gives each bounding volume's enclosing primitive, MOR(volume, k) the groups it holds and
    ''' IORBMX their count; CROSS and SHADOW walk volume, then group, then member.
    ''' </summary>
    Dim MBV(IBMD) As Integer
    Dim MOR(IBMD, IOBMD) As Integer
    Dim IORBMX(IBMD) As Integer
    Dim IXMX As Integer = 320
    Dim ILVLMX As Integer = 40
    Dim IRED(IXMX) As Integer
    Dim IGRN(IXMX) As Integer
    Dim IBLU(IXMX) As Integer
    ''' <summary>
    ''' Stack of pending refracted rays, filled from index 1 up to ISTACK: origin, direction,
    ''' energy, primitive just hit, inside/outside flag and bounce level.
    ''' </summary>
    Dim SCX(ILVLMX) As Single
    Dim SCY(ILVLMX) As Single
    Dim SCZ(ILVLMX) As Single
    Dim SVX(ILVLMX) As Single
    Dim SVY(ILVLMX) As Single
    Dim SVZ(ILVLMX) As Single
    Dim SENGY(ILVLMX) As Single
    Dim IPRS(ILVLMX) As Integer
    Dim IOUTS(ILVLMX) As Integer
    Dim ILVLS(ILVLMX) As Integer

    'View
    Dim RX, RY, RZ, VPNAX, VPNAY, VPNAZ, D, WDU As Single
    Dim IXMX1, IYMX1, IYSMX As Integer
    Dim ILG, NLG As Integer
    Dim LGTSX, LGTSY, LGTSZ, LGT As Single
    ''' <summary>
    ''' IPR is the primitive last hit, IOUT is 1 outside and -1 inside a refracting solid, ILVL
    ''' counts bounces, and IPULL = 1 marks the current ray as finished.
    ''' </summary>
    Dim ILVL, KPRP, IPR, IPRMX, IOR, IORMX, MB, MA, _
        IAND, IBV, IBVMX, IORB, IX, IY, IYMX, IOUT, _
        ISTACK, IPULL, IPUSH As Integer
    Dim YS, YMXH, VNY2, DD, VBX, VBY, VBZ, DDNX, DDNY, DDNZ, VLX, VLY, VLZ, _
        XS, XMXH, CX, CY, CZ, CXI, CYI, CZI, VAN, VAX, VAY, VAZ, ULX, ULY, ULZ, _
        VX, VY, VZ, NX, NY, NZ, ENERGY, RD, GR, BL, COST, COS2, N_PL, A, B, C, _
        EZ, VPNN, VPNX, VPNY, VPNZ, FX, LAX, LAY, LAZ, LAN, EPS1, EPS2, DGR, THX, _
        THY, THZ, CSX, CSY, CSZ, SNX, SNY, SNZ, UAX, UAY, UAZ, NAX, NAY, NAZ, _
        TMN, T, TIN, XIN, YIN, ZIN, CX1, CY1, CZ1 As Single
    ''' <summary>
    ''' IPRA and IPRB name the primitives CROSSP and INSIDE examine. INSD is positive inside,
    ''' negative outside and 0 on a surface. ISBOX is the axis of the box face last hit (1 x, 2 y, 3
    ''' z).
    ''' </summary>
    Dim IPRA, IPRB, IPRX, IANDB, INSD, ISBOX, ISBOXX, ICROSS, ISGO As Integer
    Dim VN, CMX, CMY, CMZ, AC, BC, CC, DC, SGVX, SGVY, SGVZ As Single
    ''' <summary>
    ''' Double copies used only by the type 4 intersection.
    ''' </summary>
    Dim VXdbl, VYdbl, VZdbl, CMXdbl, CMYdbl, CMZdbl, _
        Adbl, Bdbl, C_dbl, ACdbl, BCdbl, CCdbl, DCdbl, AXYdbl, AYZdbl, AZXdbl As Double
    Dim FINSD, AMB, LX, LY, LZ, SR, COSTH, BRIGHT, BRE, DIFF, HAX, HAY, HAZ, HAN, _
        HX, HY, HZ, COSBT, HL As Single
    Dim ISG, IRP, IGP, IBP As Integer
    Dim AXY, AYZ, AZX, NAN, NN, VXT, VYT, VZT, DTXTR, DTXTR2, TH, _
        N, NCP2, NCOSP, SA, SB, TR, N2COST As Single
    Dim IOUTA, ITX, JCOLR As Integer
    Dim ENGYA, ENGYP, CPW, PX, PY, PZ, VXA, VYA, VZA As Single
    Dim IOUTT As Integer

    ''' <summary>
    ''' Starts the paint state machine at the ring stage.
    ''' </summary>
    Private Sub RayTracing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Status = -1
    End Sub

    ''' <summary>
    ''' Each paint does one stage; the first two stages advance Status, so the next repaint, such as
    ''' one from the execute button, draws the following stage.
    ''' </summary>
    Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        Dim r As Integer
        Dim x As String

        g = e.Graphics

        Select Case (Status)
            Case -1
                'Init,Start
                TextBox1.Text = "タイトル画面実行ＯＫ？"
                TextBox1.Refresh()
                Using RingPen As New Pen(Color.Red, 20)
                    g.DrawEllipse(RingPen, 120, 40, 400, 400)
                End Using
                oldStatus = Status
                Status = 0
            Case 0
                TextBox1.Text = "タイトル画面作成中．．．"
                TextBox1.Refresh()
                RT_title()
                Using TitleFont As New Font("ＭＳゴシック", 24), BigFont As New Font("ＭＳゴシック", 40)
                    g.DrawString("３次元グラフィックス：", TitleFont, Brushes.AntiqueWhite, New PointF(40, 20))
                    g.DrawString("ＲａｙＴｒａｃｉｎｇ", BigFont, Brushes.AntiqueWhite, New PointF(60, 60))
                End Using
                TextBox1.Text = "タイトル画面完了"
                TextBox1.Refresh()
                oldStatus = Status
                Status = 1
            Case Else
                If ProcessingSw = 1 Then Return Else ProcessingSw = 1
                x = ListBox1.Text
                ' With nothing selected, the first scene is assumed.
                If Len(x) = 0 Then x = " 1, VB01.txt"
                r = Len(x) - 2
                ' Keeps only the first two characters and reads them as a number: " 1, VB01.txt"
                ' has length 12, so r = 10, Remove(2, 10) leaves " 1" and Val gives 1.
                NewStatus = Val(x.Remove(2, r))
                ' Traces when another scene is chosen, or on the first pass after the title while
                ' oldStatus is still 0; choosing the scene just drawn again only shows a prompt.
                If NewStatus <> Status Or oldStatus = 0 Then
                    Try
                        RT_main(e)
                    Finally
                        ' A render that throws, as on a bad scene file, still clears the flag.
                        ProcessingSw = 0
                    End Try
                    ' oldStatus takes the old Status before Status moves to the new scene, so
                    ' after the first trace oldStatus is no longer 0 and repeats are refused.
                    oldStatus = Status
                    Status = NewStatus
                Else
                    TextBox1.Text = "違う入力を選択(反転)して下さい→"
                    TextBox1.Refresh()
                End If
                ProcessingSw = 0
        End Select
    End Sub
    ''' <summary>
    ''' Fills a 640 by 480 area pixel by pixel with 1-pixel lines, and every channel stays within
    ''' 0..255. At x = 639, y = 479 alpha is 639/4 + 64 = 223.75, rounded to 224; blue is 220 -
    ''' 159.75, rounded to 60; green is (7668 + 7664)/64 = 239.6, rounded to 240.
    ''' </summary>
    Sub RT_title()
        Dim ir, ig, ib, x, y, z As Integer
        Dim c As Color
        For y = 0 To 479
            ' The row number in TextBox2 shows progress; Refresh redraws the box during the long
            ' loop.
            TextBox2.Text = Str(y)
            TextBox2.Refresh()
            ' Red fades from 240 at the top row to 0 at the bottom.
            ir = 240 - y / 2
            Dim px1, py1, px2 As Single
            py1 = y
            For x = 0 To 639
                px1 = x
                px2 = px1 + 1.0

                ' z becomes the alpha value, so the gradient grows more opaque toward the right.
                z = x / 4 + 64
                ib = 220 - x / 4
                ig = (x * 12 + y * 16) / 64

                c = Color.FromArgb(z, ir, ig, ib)
                Using LinePen As New Pen(c, 1)
                    g.DrawLine(LinePen, px1, py1, px2, py1)
                End Using

            Next
        Next
    End Sub

    'Click "実行" and Paint Status
    Private Sub JobStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobStart.Click
        ' Ignored during a trace; otherwise Refresh repaints PictureBox1 at once, which runs the
        ' next Paint stage.
        If ProcessingSw = 1 Then Return
        PictureBox1.Refresh()
    End Sub

    'Click "終了"
    Private Sub JobEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobEnd.Click
        End
    End Sub

    ''' <summary>
    ''' Traces one image. Each pixel's primary ray starts at the eye and follows bounces in place,
    ''' while refracted rays are pushed and traced after the current ray ends; the shaded colour
    ''' builds up in RD, GR and BL.
    ''' </summary>
    Sub RT_main(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Bottom pixel row; OUTP subtracts from it so that row IY = 0 appears at the bottom.
        IYSMX = 479

        Try
            DATAIN()
        Finally
            ' This closes the scene file also when its reading fails.
            FileClose()
        End Try
        ' Must follow DATAIN, since it normalizes the arrays just read and derives the view
        ' vectors used below.
        INITPR()

        For IY = 0 To IYMX
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            ' Screen coordinates are centred: with IYMX = 239, YMXH = 119.5 and YS runs from
            ' -119.5 to 119.5 in pixel units.
            YS = IY - YMXH
            ' UL, VL and VPN are orthonormal, so the direction -DD*VPN + YS*VL + XS*UL has length
            ' Sqrt(DD^2 + YS^2 + XS^2); the row's share of it is computed once here.
            VNY2 = DD * DD + YS * YS
            VBX = -DDNX + YS * VLX
            VBY = -DDNY + YS * VLY
            VBZ = -DDNZ + YS * VLZ
            For IX = 0 To IXMX
                XS = IX - XMXH
                CX = CXI
                CY = CYI
                CZ = CZI
                ' VAZ needs no XS term because UL is horizontal and has no Z part.
                VAN = Sqrt(VNY2 + XS * XS)
                VAX = VBX + XS * ULX
                VAY = VBY + XS * ULY
                VAZ = VBZ
                VX = VAX / VAN
                VY = VAY / VAN
                VZ = VAZ / VAN
                ENERGY = 1.0
                RD = 0.0
                GR = 0.0
                BL = 0.0
                ' IPR = -1 matches no primitive, so CROSS skips none on the first test; IOUT = 1
                ' marks the ray as outside all solids.
                IPR = -1
                IOUT = 1
                ILVL = 0
                ISTACK = 0
                IPULL = 0

                ' Loops while the current ray goes on (IPULL = 0) or refracted rays wait on the
                ' stack. IPULL becomes 1 before each hit test and only a reflection resets it, so
                ' a ray that misses, meets a kind 1 surface, drops below 0.1 energy or reaches
                ' ILVLMX bounces ends, and the next stacked ray is pulled.
                Do While ISTACK <> 0 Or IPULL = 0

                    If IPULL = 1 Then
                        PULL()
                        ISTACK = ISTACK - 1
                    End If
                    IPULL = 1

                    CROSS()

                    If ICROSS >= 0 Then
                        ' RAYINT adds this hit's light and leaves SR, TR, COST and NCOSP behind
                        ' for RAYST.
                        RAYINT()
                        If ILVL <> ILVLMX Then
                            ILVL = ILVL + 1
                            Select Case (KSF(IPR))
                                Case 1
                                    ENERGY = 0.0
                                Case Is <> 3
                                    ' The ray keeps SREF of its energy and is dropped below 0.1; V
                                    ' + 2cos*N with cos = -V·N mirrors V about the surface.
                                    ENERGY = SREF(IPR) * ENERGY
                                    If ENERGY < 0.1 Then Continue Do
                                    COST = -(VX * NX + VY * NY + VZ * NZ)
                                    COS2 = 2.0 * COST
                                    VX = VX + COS2 * NX
                                    VY = VY + COS2 * NY
                                    VZ = VZ + COS2 * NZ
                                    IPULL = 0
                                Case Else   'Reflect & Refract 
                                    ' RAYST turns the current ray into the reflection and may
                                    ' prepare a refracted ray, which is pushed after ISTACK is
                                    ' raised, so entries run from 1 upward.
                                    RAYST()
                                    If IPUSH = 1 Then
                                        ISTACK = ISTACK + 1
                                        PUSH()
                                    End If
                            End Select
                        End If
                    End If
                Loop

                ' Channels are capped at 255 before the Integer conversion rounds them for
                ' drawing.
                If RD > 255.0 Then RD = 255.0
                If GR > 255.0 Then GR = 255.0
                If BL > 255.0 Then BL = 255.0
                IRED(IX) = RD
                IGRN(IX) = GR
                IBLU(IX) = BL
                OUTP(e)
            Next
        Next
        TextBox1.Text = ListBox1.Text + "演算・表示完了"
        TextBox1.Refresh()

    End Sub

    ''' <summary>
    ''' Reads the scene as separated values in a fixed order: view, lights, bounce limit,
    ''' primitives, intersection groups and bounding volumes, each list ending with -1.
    ''' </summary>
    Sub DATAIN()
        'Screen Input
        Dim file As Integer = FreeFile()
        Dim x As String
        Dim f As String
        Dim p1 As Integer
        x = ListBox1.Text
        If Len(x) = 0 Then x = " 1, VB01.txt"
        p1 = Len(x) - 2
        NewStatus = Val(x.Remove(2, p1))
        TextBox1.Text = x + "入力、演算中"
        TextBox1.Refresh()

        ' Drops the four-character prefix, so " 1, VB01.txt" opens "VB01.txt".
        f = x.Remove(0, 4)
        FileOpen(file, f, OpenMode.Input)
        Input(file, RX)
        Input(file, RY)
        Input(file, RZ)
        Input(file, VPNAX)
        Input(file, VPNAY)
        Input(file, VPNAZ)
        Input(file, D)
        Input(file, WDU)
        Input(file, IXMX1)
        Input(file, IYMX1)
        Input(file, NLG)
        ' Each light gives a direction toward the light and an intensity. The direction is stored
        ' negated, so RAYINT's COSTH = -(N·L) equals N dotted with the direction toward the light.
        For ILG = 1 To NLG
            Input(file, LGTSX)
            Input(file, LGTSY)
            Input(file, LGTSZ)
            Input(file, LGT)
            LGX(ILG) = -LGTSX
            LGY(ILG) = -LGTSY
            LGZ(ILG) = -LGTSZ
            LGA(ILG) = LGT
        Next
        Input(file, ILVLMX)
        Input(file, KPRP)
        IPR = 0
        ' A record starts with its type; types above 20 carry three extra rotation angles in
        ' degrees, and a type of -1 ends the list.
        Do While KPRP <> -1
            IPR = IPR + 1
            KPR(IPR) = KPRP
            Input(file, KSF(IPR))
            Input(file, CAMB(IPR))
            Input(file, CDIFF(IPR))
            Input(file, SREF(IPR))
            Input(file, ILGT(IPR))
            Input(file, KPLGT(IPR))
            Input(file, RFRIND(IPR))
            Input(file, CTRNSP(IPR))
            Input(file, KTX(IPR))
            Input(file, DTX(IPR))
            Input(file, ISGP(IPR))
            Input(file, AP(IPR))
            Input(file, BP(IPR))
            Input(file, CP(IPR))
            Input(file, XM(IPR))
            Input(file, YM(IPR))
            Input(file, ZM(IPR))
            Input(file, IR(IPR))
            Input(file, IG(IPR))
            Input(file, IB(IPR))
            If KPRP > 20 Then
                Input(file, DGX(IPR))
                Input(file, DGY(IPR))
                Input(file, DGZ(IPR))
            End If
            Input(file, KPRP)
        Loop
        IPRMX = IPR
        Input(file, MB)
        ' Each group is a run of primitive indices ended by -1, and a group that starts with -1
        ' ends the list: 1, 2, -1, 3, -1, -1 makes group 1 of primitives 1 and 2 and group 2 of
        ' primitive 3.
        IOR = 0
        Do While MB <> -1
            IOR = IOR + 1
            MA = MB
            IAND = 0
            Do While MA <> -1
                IAND = IAND + 1
                MAND(IOR, IAND) = MA
                Input(file, MA)
            Loop
            IANDMX(IOR) = IAND
            Input(file, MB)
        Loop
        IORMX = IOR
        ' Each bounding volume is an enclosing primitive index followed by group indices ended by
        ' -1; a leading -1 ends the list.
        Input(file, MB)
        IBV = 0
        Do While MB <> -1
            IBV = IBV + 1
            MBV(IBV) = MB
            Input(file, MA)
            IORB = 0
            Do While MA <> -1
                IORB = IORB + 1
                MOR(IBV, IORB) = MA
                Input(file, MA)
            Loop
            IORBMX(IBV) = IORB
            Input(file, MB)
        Loop
        IBVMX = IBV
        FileClose(file)
    End Sub
    Sub INITPR()
        For IPR = 1 To IPRMX
            KPRP = KPR(IPR)
            ' Types above 20 are rotated variants; the flag goes to IROTP and the base type is
            ' restored.
            If KPRP > 20 Then
                IROTP(IPR) = 1
                KPR(IPR) = KPRP - 20
            Else
                IROTP(IPR) = 0
            End If

            Select Case (KPR(IPR))

                Case 1      'Plane
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Planes get a unit normal. A negative ISGP flips the normal instead and is
                    ' then set to 1, so afterwards every plane has ISGP 1 and its solid side lies
                    ' opposite the normal.
                    N_PL = 1.0 / Sqrt(A * A + B * B + C * C)
                    If ISGP(IPR) < 0 Then
                        ISGP(IPR) = 1
                        N_PL = -N_PL
                    End If
                    AP(IPR) = A * N_PL
                    BP(IPR) = B * N_PL
                    CP(IPR) = C * N_PL

                Case 3
                    GoTo case4
                Case 4
case4:
                    ' Semi-axis lengths become coefficients Sign(a)/a^2: a = 2 gives 0.25, so x =
                    ' 2 satisfies 0.25*x^2 = 1. A negative length gives a negative coefficient,
                    ' and 0 stays 0, leaving that axis unbounded.
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    If A <> 0.0 Then
                        AP(IPR) = Sign(A) / (A * A)
                    End If
                    If B <> 0.0 Then
                        BP(IPR) = Sign(B) / (B * B)
                    End If
                    If C <> 0.0 Then
                        CP(IPR) = Sign(C) / (C * C)
                    End If
                    If IROTP(IPR) = 1 Then
                        ' INITR works on the current IPR, so it must be called inside this loop.
                        INITR()
                    End If

            End Select
        Next

        VPNN = Sqrt(VPNAX * VPNAX + VPNAY * VPNAY + VPNAZ * VPNAZ)
        VPNX = VPNAX / VPNN
        VPNY = VPNAY / VPNN
        VPNZ = VPNAZ / VPNN
        ' UL is the horizontal unit vector across the screen and VL = VPN × UL the upward one; VPN
        ' = (1, 0, 0) gives UL = (0, 1, 0) and VL = (0, 0, 1). A vertical VPN has no horizontal
        ' part, so fixed axes are used.
        If VPNX <> 0.0 Or VPNY <> 0.0 Then
            EZ = Sqrt(VPNX * VPNX + VPNY * VPNY)
            ULX = -VPNY / EZ
            ULY = VPNX / EZ
            VLX = -VPNZ * ULY
            VLY = VPNZ * ULX
            VLZ = EZ
        Else
            ULX = Sign(VPNZ)
            ULY = 0.0
            VLX = 0.0
            VLY = 1.0
            VLZ = 0.0
        End If
        IXMX = IXMX1 - 1
        IYMX = IYMX1 - 1
        ' FX is pixels per world unit and DD the eye distance in pixels: 320 columns with WDU = 10
        ' give IXMX = 319 and FX = 31.9, and with D = 20, DD = 638.
        FX = IXMX / WDU
        DD = D * FX
        ' The eye sits D units from RX..RZ along VPN and looks back along -VPN.
        CXI = RX + D * VPNX
        CYI = RY + D * VPNY
        CZI = RZ + D * VPNZ
        DDNX = DD * VPNX
        DDNY = DD * VPNY
        DDNZ = DD * VPNZ
        XMXH = IXMX / 2.0
        YMXH = IYMX / 2.0

        For ILG = 1 To NLG
            LAX = LGX(ILG)
            LAY = LGY(ILG)
            LAZ = LGZ(ILG)
            LAN = Sqrt(LAX * LAX + LAY * LAY + LAZ * LAZ)
            LXA(ILG) = LAX / LAN
            LYA(ILG) = LAY / LAN
            LZA(ILG) = LAZ / LAN
        Next
        ' Tolerances scale with the screen width: EPS2 rejects hits closer than that to the ray
        ' origin, and EPS1 moves accepted points slightly past the surface.
        EPS1 = WDU * 0.00001
        EPS2 = WDU * 0.00002
    End Sub
    ''' <summary>
    ''' Builds a rotated quadric. U, V and N are the local x, y and z axes after rotations by DGX,
    ''' DGY and DGZ degrees, and the coefficient matrix becomes A*U*U' + B*V*V' + C*N*N', whose
    ''' diagonal goes to AP..CP and off-diagonals to AXYP..AZXP. It overwrites the VAX..VAZ and
    ''' NAX..NAZ fields, which are set afresh before their later use.
    ''' </summary>
    Sub INITR()
        DGR = 0.0174533
        THX = DGX(IPR) * DGR
        THY = DGY(IPR) * DGR
        THZ = DGZ(IPR) * DGR
        CSX = Cos(THX)
        CSY = Cos(THY)
        CSZ = Cos(THZ)
        SNX = Sin(THX)
        SNY = Sin(THY)
        SNZ = Sin(THZ)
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
        AP(IPR) = UAX * UAX * A + VAX * VAX * B + NAX * NAX * C
        BP(IPR) = UAY * UAY * A + VAY * VAY * B + NAY * NAY * C
        CP(IPR) = UAZ * UAZ * A + VAZ * VAZ * B + NAZ * NAZ * C
        AXYP(IPR) = UAX * UAY * A + VAX * VAY * B + NAX * NAY * C
        AYZP(IPR) = UAY * UAZ * A + VAY * VAZ * B + NAY * NAZ * C
        AZXP(IPR) = UAZ * UAX * A + VAZ * VAX * B + NAZ * NAX * C
    End Sub
    ''' <summary>
    ''' Finds the nearest accepted surface point along the current ray. A member's hit counts only
    ''' if it is nearer than TMN and inside every other member of its group. The winner's point goes
    ''' to CX1..CZ1 and its primitive to IPR, with ICROSS = -1 when nothing qualifies.
    ''' </summary>
    Sub CROSS()
        TMN = 1.0E+10
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            ' Values of 99 or more mean no bounding primitive. Otherwise a miss on the bound from
            ' outside it, or a bound hit no nearer than the current best, skips the whole volume.
            If IPRA < 99 Then
                CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    INSIDE()
                    If INSD < 0 Then Continue For
                ElseIf T >= TMN Then
                    Continue For
                End If
            End If
            For IORB = 1 To IORBMX(IBV)
                IOR = MOR(IBV, IORB)
                For IAND = 1 To IANDMX(IOR)
                    IPRA = MAND(IOR, IAND)
                    ' A ray leaving a plane or box in its positive sense cannot meet that same
                    ' non-refracting surface again, so it is skipped; refracting surfaces stay
                    ' eligible for the exit hit.
                    If IPRA = IPR And ISGP(IPRA) > 0 _
                        And KPR(IPRA) < 3 And KSF(IPRA) <> 3 Then
                        GoTo CROSSAND
                    End If
                    CROSSP()
                    If ICROSS < 0 Then GoTo CROSSAND
                    ' TIN moves the point EPS1 past the surface, so inside tests against
                    ' neighbours are not decided exactly on a boundary.
                    TIN = T + EPS1
                    If TIN >= TMN Then GoTo CROSSAND
                    XIN = VX * TIN + CX
                    YIN = VY * TIN + CY
                    ZIN = VZ * TIN + CZ
                    ' A ray travelling inside a refracting solid takes that exit point without
                    ' checking the other group members.
                    If KSF(IPRA) = 3 And IOUT = -1 Then
                        GoTo SKIPINSIDE
                    End If
                    For IANDB = 1 To IANDMX(IOR)
                        If IANDB <> IAND Then
                            IPRB = MAND(IOR, IANDB)
                            ' INSIDE gives 0 on a boundary, which is accepted like inside.
                            INSIDE()
                            If INSD < 0 Then GoTo CROSSAND
                        End If
                    Next
SKIPINSIDE:
                    TMN = TIN
                    CX1 = XIN
                    CY1 = YIN
                    CZ1 = ZIN
                    IPRX = IPRA
                    ISBOXX = ISBOX
CROSSAND:       Next
            Next
        Next
        ' When TMN still holds its start value there was no hit; otherwise IPR now names the hit
        ' primitive, which the next CROSS call uses for its skip test.
        If TMN = 1.0E+10 Then
            ICROSS = -1
        Else
            ICROSS = 1
            IPR = IPRX
            ISBOX = ISBOXX
        End If
    End Sub
    ''' <summary>
    ''' Intersects the ray from CX..CZ along VX..VZ with primitive IPRA, giving distance T and
    ''' ICROSS = 1, or ICROSS = -1. ISGO = ISGP*IOUT picks the crossing: a positive value wants the
    ''' surface entered from outside, a negative one the surface left from inside.
    ''' </summary>
    Sub CROSSP()
        CMX = CX - XM(IPRA)
        CMY = CY - YM(IPRA)
        CMZ = CZ - ZM(IPRA)
        A = AP(IPRA)
        B = BP(IPRA)
        C = CP(IPRA)
        ISGO = ISGP(IPRA) * IOUT
        ICROSS = 1
        Select Case (KPR(IPRA))
            Case 1
                ' T = (CM·N)/(-(V·N)) does not depend on ISGO, which only rejects rays moving the
                ' wrong way. For the plane z = 0 with normal (0,0,1) and a ray from z = 5 along
                ' (0,0,-1), VN = 1 and T = 5.
                VN = -(VX * A + VY * B + VZ * C) * ISGO
                If VN <= 0.0 Then ICROSS = -1 : Return
                T = (CMX * A + CMY * B + CMZ * C) / VN * ISGO
                If T <= EPS2 Then ICROSS = -1 : Return

            Case 2
                If VX <> 0.0 Then
                    ' For each axis, the near face is used when entering and the far face when
                    ' leaving: a centre offset CMX = -5 with half-extent 1 and VX = 1 gives T = (5
                    ' - 1)/1 = 4 at x = -1. The first face whose point lies within the other two
                    ' extents decides the result.
                    SGVX = ISGO * Sign(VX)
                    If SGVX > 0.0 Then
                        T = (-CMX - A) / VX
                    Else
                        T = (-CMX + A) / VX
                    End If
                    If Abs(VY * T + CMY) <= B Then
                        If Abs(VZ * T + CMZ) <= C Then
                            If T > EPS2 Then
                                ISBOX = 1
                                Return
                            Else
                                ICROSS = -1
                                Return
                            End If
                        End If
                    End If
                End If
                If VY <> 0.0 Then
                    SGVY = ISGO * Sign(VY)
                    If SGVY > 0.0 Then
                        T = (-CMY - B) / VY
                    Else
                        T = (-CMY + B) / VY
                    End If
                    If Abs(VX * T + CMX) <= A Then
                        If Abs(VZ * T + CMZ) <= C Then
                            If T > EPS2 Then
                                ISBOX = 2
                                Return
                            Else
                                ICROSS = -1
                                Return
                            End If
                        End If
                    End If
                End If
                If VZ = 0.0 Then ICROSS = -1 : Return
                SGVZ = ISGO * Sign(VZ)
                If SGVZ > 0.0 Then
                    T = (-CMZ - C) / VZ
                Else
                    T = (-CMZ + C) / VZ
                End If
                If Abs(VX * T + CMX) <= A Then
                    If Abs(VY * T + CMY) <= B Then
                        If T > EPS2 Then
                            ISBOX = 3
                            Return
                        Else
                            ICROSS = -1
                            Return
                        End If
                    End If
                End If
                ICROSS = -1

            Case 3
                ' Putting CM + t*V into the quadric gives AC*t^2 + 2*BC*t + CC = 0, so BC is half
                ' the linear term and DC a quarter of the discriminant.
                AC = VX * VX * A + VY * VY * B + VZ * VZ * C
                BC = CMX * VX * A + CMY * VY * B + CMZ * VZ * C
                CC = CMX * CMX * A + CMY * CMY * B + CMZ * CMZ * C - 1.0
                If IROTP(IPRA) <> 0 Then
                    AXY = AXYP(IPRA)
                    AYZ = AYZP(IPRA)
                    AZX = AZXP(IPRA)
                    AC = AC + 2.0 * (VX * VY * AXY + VY * VZ * AYZ + VZ * VX * AZX)
                    BC = BC + (CMX * VY + CMY * VX) * AXY _
                        + (CMY * VZ + CMZ * VY) * AYZ _
                        + (CMZ * VX + CMX * VZ) * AZX
                    CC = CC + 2.0 * (CMX * CMY * AXY _
                        + CMY * CMZ * AYZ + CMZ * CMX * AZX)
                End If
                ' A ray along a left-out axis, as along a cylinder, gives AC = 0 and meets no wall.
                DC = BC * BC - AC * CC
                If DC < 0.0 Or AC = 0 Then ICROSS = -1 : Return
                ' With AC > 0, entering takes the smaller root and leaving the larger. For a unit
                ' sphere at the origin and a ray from (0,0,-5) along (0,0,1): AC = 1, BC = -5, CC
                ' = 24 and DC = 1, so T = 4 entering and 6 leaving.
                If ISGO > 0 Then
                    T = (-BC - Sqrt(DC)) / AC
                Else
                    T = (-BC + Sqrt(DC)) / AC
                End If
                If T <= EPS2 Then ICROSS = -1 : Return

            Case 4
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

                If IROTP(IPRA) <> 0 Then
                    AXYdbl = AXYP(IPRA)
                    AYZdbl = AYZP(IPRA)
                    AZXdbl = AZXP(IPRA)
                    ACdbl = ACdbl + 2.0 * (VXdbl * VYdbl * AXYdbl + VYdbl * VZdbl * AYZdbl + VZdbl * VXdbl * AZXdbl)

                    BCdbl = BCdbl + (CMXdbl * VYdbl + CMYdbl * VXdbl) * AXYdbl _
                        + (CMYdbl * VZdbl + CMZdbl * VYdbl) * AYZdbl _
                        + (CMZdbl * VXdbl + CMXdbl * VZdbl) * AZXdbl
                    CCdbl = CCdbl + 2.0 * (CMXdbl * CMYdbl * AXYdbl _
                        + CMYdbl * CMZdbl * AYZdbl + CMZdbl * CMXdbl * AZXdbl)
                End If

                AC = ACdbl
                BC = BCdbl
                CC = CCdbl

                ' With AC = 0 the equation is linear, 2*BC*t + CC = 0, so t = -CC/(2*BC); if BC is
                ' also 0 there is no crossing.
                If AC = 0.0 Then
                    If BC <> 0.0 Then
                        T = 0.0 - CC / (2.0 * BC)
                    Else
                        ICROSS = -1 : Return
                    End If
                    If T <= EPS2 Then ICROSS = -1 : Return
                Else
                    DCdbl = BCdbl * BCdbl - ACdbl * CCdbl
                    DC = DCdbl
                    If DC < 0.0 Then ICROSS = -1 : Return
                    If ISGO > 0 Then
                        T = (-BC - Sqrt(DC)) / AC
                    Else
                        T = (-BC + Sqrt(DC)) / AC
                    End If
                    If T <= EPS2 Then ICROSS = -1 : Return
                End If

        End Select
    End Sub
    ''' <summary>
    ''' Classifies XIN..ZIN against primitive IPRB: INSD is 1 inside its solid, -1 outside and 0 on
    ''' the surface; a negative ISGP turns boxes and quadrics into their complement.
    ''' </summary>
    Sub INSIDE()
        CMX = XIN - XM(IPRB)
        CMY = YIN - YM(IPRB)
        CMZ = ZIN - ZM(IPRB)
        ISG = ISGP(IPRB)
        Select Case (KPR(IPRB))
            Case 1
                ' The solid side of a plane is the side opposite its normal.
                INSD = -Sign(AP(IPRB) * CMX + BP(IPRB) * CMY _
                    + CP(IPRB) * CMZ)
                Return

            Case 2
                INSD = -ISG
                If Abs(CMX) > AP(IPRB) Then Return
                If Abs(CMY) > BP(IPRB) Then Return
                If Abs(CMZ) > CP(IPRB) Then Return
                INSD = ISG
                Return

            Case 3
                ' FINSD < 0 means inside: a unit sphere gives -1 at its centre, so INSD =
                ' -Sign(-1) = 1.
                FINSD = CMX * CMX * AP(IPRB) _
                    + CMY * CMY * BP(IPRB) _
                    + CMZ * CMZ * CP(IPRB) - 1.0
                If IROTP(IPRB) <> 0 Then
                    FINSD = FINSD + 2.0 * (CMX * CMY * AXYP(IPRB) _
                    + CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                End If

            Case 4
                FINSD = CMX * CMX * AP(IPRB) _
                    + CMY * CMY * BP(IPRB) _
                    + CMZ * CMZ * CP(IPRB)
                If IROTP(IPRB) <> 0 Then
                    FINSD = FINSD + 2.0 * (CMX * CMY * AXYP(IPRB) _
                        + CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                    INSD = -Sign(ISG * FINSD)
                    Return
                End If

            Case Else
                Return
        End Select
        INSD = -Sign(ISG * FINSD)
    End Sub
    ''' <summary>
    ''' Moves the ray origin to the point CROSS found and sets the normal, texture colour and
    ''' highlight fraction SR. It then adds ambient light, followed by diffuse and highlight light
    ''' from each light source, all scaled by the ray's ENERGY.
    ''' </summary>
    Sub RAYINT()
        CX = CX1
        CY = CY1
        CZ = CZ1
        NORMAL()
        ' Textures rewrite the primitive's own colour entries, so the colour read below matches
        ' this hit point.
        If KTX(IPR) <> 0 Then TXTR()
        Select Case (KSF(IPR))
            Case 1
                SR = 0.0
            Case 2
                SR = SREF(IPR)
            Case Else
                ' SRTR also sets TR, COST and NCOSP, which RAYST uses after this returns.
                SRTR()
        End Select
        IRP = IR(IPR)
        IGP = IG(IPR)
        IBP = IB(IPR)
        AMB = CAMB(IPR) * ENERGY
        RD = RD + AMB * IRP
        GR = GR + AMB * IGP
        BL = BL + AMB * IBP

        For ILG = 1 To NLG
            LX = LXA(ILG)
            LY = LYA(ILG)
            LZ = LZA(ILG)
            LGT = LGA(ILG)

            COSTH = -(NX * LX + NY * LY + NZ * LZ)
            BRIGHT = 1.0
            ' A surface facing away from a light gets neither diffuse nor highlight from it;
            ' otherwise SHADOW scales BRIGHT by whatever lies between the point and the light.
            If COSTH < 0.0 Then
                BRIGHT = 0.0
                GoTo skip_diffuse
            Else
                SHADOW()
                If BRIGHT = 0.0 Then GoTo skip_diffuse
            End If

            BRE = LGT * BRIGHT * ENERGY
            DIFF = CDIFF(IPR) * COSTH * BRE
            RD = RD + DIFF * IRP
            GR = GR + DIFF * IGP
            BL = BL + DIFF * IBP
skip_diffuse:
            If SR = 0.0 Then GoTo skip_specular
            If ILGT(IPR) = 0 Or BRIGHT = 0.0 Then GoTo skip_specular

            ' H is the unit bisector of the directions toward the light (-L) and toward the viewer
            ' (-V). The highlight grows with N·H raised to KPLGT, and ILGT both scales it and
            ' turns it off when 0.
            HAX = -(LX + VX)
            HAY = -(LY + VY)
            HAZ = -(LZ + VZ)
            HAN = Sqrt(HAX * HAX + HAY * HAY + HAZ * HAZ)
            HX = HAX / HAN
            HY = HAY / HAN
            HZ = HAZ / HAN
            COSBT = NX * HX + NY * HY + NZ * HZ
            If COSBT <= 0.0 Then GoTo skip_specular

            HL = SR * COSBT ^ KPLGT(IPR) * BRE * ILGT(IPR)
            ' The highlight is white, added equally to all three channels.
            RD = RD + HL
            GR = GR + HL
            BL = BL + HL
skip_specular:
        Next
    End Sub
    ''' <summary>
    ''' Sets the unit normal NX..NZ at CX..CZ for primitive IPR, signed by ISGO = ISGP*IOUT so that
    ''' it is flipped for a ray inside a refracting solid.
    ''' </summary>
    Sub NORMAL()
        ISGO = ISGP(IPR) * IOUT
        CMX = CX - XM(IPR)
        CMY = CY - YM(IPR)
        CMZ = CZ - ZM(IPR)

        Select Case (KPR(IPR))
            Case 1
                NX = ISGO * AP(IPR)
                NY = ISGO * BP(IPR)
                NZ = ISGO * CP(IPR)

            Case 2
                ' A box normal points against the ray along the axis of the face hit, as recorded
                ' in ISBOX by CROSSP.
                Select Case (ISBOX)
                    Case 1
                        NX = -Sign(VX)
                        NY = 0.0
                        NZ = 0.0
                    Case 2
                        NX = 0.0
                        NY = -Sign(VY)
                        NZ = 0.0
                    Case 3
                        NX = 0.0
                        NY = 0.0
                        NZ = -Sign(VZ)
                End Select
            Case 3, 4
                ' Half the gradient of the quadratic form, Q times CM; its length does not matter
                ' because it is normalized below.
                NAX = CMX * AP(IPR)
                NAY = CMY * BP(IPR)
                NAZ = CMZ * CP(IPR)
                If IROTP(IPR) <> 0 Then
                    AXY = AXYP(IPR)
                    AYZ = AYZP(IPR)
                    AZX = AZXP(IPR)
                    NAX = NAX + CMY * AXY + CMZ * AZX
                    NAY = NAY + CMZ * AYZ + CMX * AXY
                    NAZ = NAZ + CMX * AZX + CMY * AYZ
                End If
                NAN = Sqrt(NAX * NAX + NAY * NAY + NAZ * NAZ)
                ' Where the gradient is zero, as at the centre of a type 4 quadric, the divisor 1
                ' avoids dividing by zero and leaves a zero normal.
                If NAN = 0 Then NAN = 1.0
                NN = 1.0 / NAN * ISGO
                NX = NAX * NN
                NY = NAY * NN
                NZ = NAZ * NN
            Case Else
                Return
        End Select
    End Sub
    ''' <summary>
    ''' Casts a ray from the shaded point toward the current light. It sets BRIGHT to 0 at the first
    ''' accepted hit on a surface that is not kind 3, or multiplies it by CTRNSP for each kind 3
    ''' one, with no distance limit. VX..VZ and IOUT are saved and restored for RAYINT and RT_main,
    ''' while CROSS's loop fields are reused freely.
    ''' </summary>
    Sub SHADOW()
        VXT = VX
        VYT = VY
        VZT = VZ
        VX = -LX
        VY = -LY
        VZ = -LZ
        IOUTA = IOUT
        IOUT = 1
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            If IPRA < 99 Then
                CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    INSIDE()
                    If INSD < 0 Then Continue For
                End If
            End If
            For IORB = 1 To IORBMX(IBV)
                IOR = MOR(IBV, IORB)
                For IAND = 1 To IANDMX(IOR)
                    IPRA = MAND(IOR, IAND)
                    ' The surface just hit is skipped whenever its ISGP is positive, for every
                    ' shape type.
                    If IPRA = IPR And ISGP(IPRA) > 0 Then
                        GoTo SHADOWAND
                    End If
                    CROSSP()
                    If ICROSS < 0 Then GoTo SHADOWAND
                    TIN = T + EPS1
                    XIN = VX * TIN + CX
                    YIN = VY * TIN + CY
                    ZIN = VZ * TIN + CZ
                    For IANDB = 1 To IANDMX(IOR)
                        If IANDB <> IAND Then
                            IPRB = MAND(IOR, IANDB)
                            INSIDE()
                            If INSD < 0 Then GoTo SHADOWAND
                        End If
                    Next
                    If KSF(IPRA) <> 3 Then
                        BRIGHT = 0.0
                        GoTo SHADOWEND
                    End If
                    BRIGHT = CTRNSP(IPRA) * BRIGHT
                    ' Leaves the group after one transparent member, so each group dims the light
                    ' at most once.
                    Exit For
SHADOWAND:      Next
            Next
        Next
SHADOWEND:
        VX = VXT
        VY = VYT
        VZ = VZT
        IOUT = IOUTA
    End Sub
    ''' <summary>
    ''' Recolours primitive IPR from the hit position relative to its centre.
    ''' </summary>
    Sub TXTR()
        DTXTR = DTX(IPR)
        DTXTR2 = DTXTR * 2
        ITX = 1
        CMX = CX - XM(IPR)
        CMY = CY - YM(IPR)
        CMZ = CZ - ZM(IPR)

        Select Case (KTX(IPR))
            Case 1
                ' Checkerboard in x and y with squares of side DTX, changing green only. Int
                ' rounds down, so CMX = 1.5 with DTX = 1 gives 1.5 - 0*2 = 1.5 > 1 and flips ITX,
                ' and negative offsets tile the same way.
                If CMX - Int(CMX / DTXTR2) * DTXTR2 > DTXTR Then ITX = -ITX

                If CMY - Int(CMY / DTXTR2) * DTXTR2 > DTXTR Then ITX = -ITX

                If ITX = 1 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
            Case 2
                ' Six colour bands along y, each DTX wide; bits 4, 2 and 1 of the band number
                ' switch on green, red and blue. Mod keeps the sign, so -1 Mod 6 + 1 = 0 is raised
                ' to 6 (green and red), while 2.3 gives Int 2 and JCOLR 3 (red and blue).
                JCOLR = Int(CMY / DTXTR) Mod 6 + 1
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
            Case 3
                If CMX <> 0.0 Then
                    ' TH is the angle around the z axis in 0..2π; the parity of CMZ/DTX - 8*TH/2π
                    ' gives stripes that wind around the axis, changing 8 times per turn at a
                    ' fixed height.
                    TH = Atan(CMY / CMX)
                Else
                    TH = Sign(CMY) * 1.5708
                End If
                If CMX < 0.0 Then TH = TH + 3.14159
                If TH < 0.0 Then TH = TH + 6.28318
                If Abs(Int(CMZ / DTXTR - 8.0 * TH / 6.28318) Mod 2) = 0 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Fresnel reflectance for unpolarized light, averaging the two polarization terms, with the
    ''' index ratio inverted when the ray is inside. NCP2 &lt;= 0 is total internal reflection,
    ''' giving SR = 1 and TR = 0. Example: N = 1.5 at normal incidence gives NCOSP = 1.5, SA = SB =
    ''' 0.04, SR = 0.04 and TR = 0.96.
    ''' </summary>
    Sub SRTR()
        N = RFRIND(IPR)
        If IOUT = -1 Then N = 1.0 / N
        COST = -(VX * NX + VY * NY + VZ * NZ)
        NCP2 = N * N + COST * COST - 1.0
        If NCP2 <= 0.0 Then
            SR = 1.0
            TR = 0.0
        Else
            ' NCOSP equals N times the cosine of the refraction angle.
            NCOSP = Sqrt(NCP2)
            SA = ((COST - NCOSP) / (COST + NCOSP)) ^ 2.0
            N2COST = N * N * COST
            SB = ((N2COST - NCOSP) / (N2COST + NCOSP)) ^ 2.0
            SR = (SA + SB) / 2.0
            TR = 1.0 - SR
        End If
    End Sub
    ''' <summary>
    ''' Splits the ray at a kind 3 surface. The current ray continues as the reflection with SR of
    ''' the energy if that is at least 0.1, and a refracted ray with TR of the energy is prepared in
    ''' PX..PZ for PUSH if that is at least 0.1.
    ''' </summary>
    Sub RAYST()
        ENGYA = ENERGY
        ' The incoming direction is saved because the reflection overwrites VX..VZ before the
        ' refraction needs it.
        VXA = VX
        VYA = VY
        VZA = VZ
        ENERGY = SR * ENGYA
        If ENERGY < 0.1 Then
            GoTo skip_reflection
        End If
        COS2 = 2.0 * COST
        VX = VX + COS2 * NX
        VY = VY + COS2 * NY
        VZ = VZ + COS2 * NZ
        IPULL = 0
skip_reflection:
        IPUSH = 0
        ENGYP = TR * ENGYA
        If ENGYP < 0.1 Then Return
        ' P = (V + (COST - NCOSP)*N)/N is the unit refracted direction; at normal incidence V =
        ' -N, so P = -N and there is no bend.
        CPW = COST - NCOSP
        PX = (VXA + CPW * NX) / N
        PY = (VYA + CPW * NY) / N
        PZ = (VZA + CPW * NZ) / N
        ' The refracted ray is on the other side of the surface, so its inside/outside flag is
        ' flipped.
        IOUTT = -IOUT
        IPUSH = 1
    End Sub
    ''' <summary>
    ''' Stores the pending ray at slot ISTACK, which RT_main raises before the call; PULL reads the
    ''' same slot before RT_main lowers it, so the last ray pushed is traced first.
    ''' </summary>
    Sub PUSH()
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
    ''' <summary>
    ''' Restores a stacked ray together with its level, so bounce counting resumes from the split.
    ''' </summary>
    Sub PULL()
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
    ''' <summary>
    ''' Draws the current pixel as two crossing 1-pixel diagonals in a 2 by 2 cell, flipped
    ''' vertically: IX = 10, IY = 0 draws from (20, 479) to (21, 478) and from (20, 478) to (21,
    ''' 479).
    ''' </summary>
    Sub OUTP(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim px1, py1, px2, py2 As Single
        Dim ir, ig, ib, z As Integer
        Dim c As Color

        g = e.Graphics
        px1 = IX * 2
        py1 = IYSMX - IY * 2
        px2 = px1 + 1.0
        py2 = py1 - 1.0
        z = 255
        ir = RD
        ig = GR
        ib = BL
        c = Color.FromArgb(z, ir, ig, ib)
        Using LinePen As New Pen(c, 1)
            g.DrawLine(LinePen, px1, py1, px2, py2)
            g.DrawLine(LinePen, px1, py2, px2, py1)
        End Using

    End Sub


    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

    End Sub

End Class
