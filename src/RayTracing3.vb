''' <summary>
''' A Windows Forms ray tracer that draws straight onto the PictureBox's paint Graphics. The first
''' paint draws a gradient title screen. Later paints read the scene file named by the selected list
''' entry and render it. RT_main calls DATAIN to load the camera, lights, primitives and their
''' grouping, then INITPR to prepare them. It then traces one ray per sample: CROSS finds the
''' nearest hit, RAYINT shades it with help from SHADOW and TXTR, and the ray is either mirrored,
''' stopped, or split by RAYST. Split rays wait on a PUSH/PULL stack. The subroutines take no
''' parameters and pass their inputs and results through shared class fields, so their call order
''' matters.
''' </summary>
Public Class RayTracing3
    Dim g As Graphics
    ''' <summary>
    ''' Status is the number of the scene last rendered, or 0 before the title is drawn.
    ''' ProcessingSw is 1 while a render runs and makes paints and clicks return at once. ReviewSw =
    ''' 1 asks the next paint to render the current selection again.
    ''' </summary>
    Dim Status, oldStatus, NewStatus, ProcessingSw, ReviewSw As Integer
    ''' <summary>
    ''' RotRight and ShiftUp hold the text of TextBox3 and TextBox4. INITPR turns them into RotTh, a
    ''' view rotation about z in degrees, and ShiftDz, a tilt added to the view direction's z.
    ''' </summary>
    Dim RotRight, ShiftUp As String
    Dim RotTh, ShiftDz, D_org As Single

    'input values
    Dim ILGMX As Integer = 20
    ''' <summary>
    ''' Per-light arrays filled from index 1 to NLG. LGX..LGZ keep the file's direction negated, LGA
    ''' keeps its intensity, and LXA..LZA hold the unit vector INITPR makes from LGX..LGZ.
    ''' </summary>
    Dim LGX(ILGMX), LGY(ILGMX), LGZ(ILGMX), LGA(ILGMX), LXA(ILGMX), LYA(ILGMX), LZA(ILGMX) As Single
    Dim IPMD As Integer = 40
    ''' <summary>
    ''' Per-primitive arrays filled from index 1 to IPRMX by DATAIN. KPR is the shape kind: 1 plane,
    ''' 2 box, 3 quadric with a -1 term, 4 quadric without it, each plus 20 when rotated. For KSF, 1
    ''' ends the ray after shading, 3 splits it by Fresnel terms, and any other value mirrors it
    ''' scaled by SREF.
    ''' </summary>
    Dim KPR(IPMD), KSF(IPMD) As Integer
    ''' <summary>
    ''' Ambient and diffuse factors; RAYINT multiplies them by ENERGY and by the primitive's
    ''' IR/IG/IB.
    ''' </summary>
    Dim CAMB(IPMD), CDIFF(IPMD) As Single
    Dim SREF(IPMD) As Single
    ''' <summary>
    ''' ILGT scales the highlight, and 0 switches it off. KPLGT is the exponent applied to the
    ''' highlight cosine.
    ''' </summary>
    Dim ILGT(IPMD), KPLGT(IPMD) As Integer
    ''' <summary>
    ''' RFRIND is the index used by SRTR for KSF 3 surfaces. It is inverted when the ray is inside.
    ''' </summary>
    Dim RFRIND(IPMD) As Single
    ''' <summary>
    ''' CTRNSP is the factor by which a refracting blocker dims light in SHADOW. DTX is the cell
    ''' size of the TXTR pattern.
    ''' </summary>
    Dim CTRNSP(IPMD), DTX(IPMD) As Single
    ''' <summary>
    ''' KTX picks the TXTR pattern, with 0 meaning none. ISGP is +1 for a solid and -1 for an
    ''' inverted one (INITPR turns a plane's -1 into a flipped normal). IROTP is set by INITPR for
    ''' kinds read above 20.
    ''' </summary>
    Dim KTX(IPMD), ISGP(IPMD), IROTP(IPMD) As Integer
    ''' <summary>
    ''' AP/BP/CP hold the plane normal, the box half-sizes, or for quadrics the signed 1/a² values
    ''' INITPR makes from the file's semi-axes. DGX..DGZ hold rotation angles in degrees.
    ''' </summary>
    Dim AP(IPMD), BP(IPMD), CP(IPMD), DGX(IPMD), DGY(IPMD), DGZ(IPMD) As Single
    ''' <summary>
    ''' Off-diagonal quadric terms filled by INITR for rotated quadrics only.
    ''' </summary>
    Dim AXYP(IPMD), AYZP(IPMD), AZXP(IPMD) As Single
    ''' <summary>
    ''' Centre of the primitive; for a plane, a point on it.
    ''' </summary>
    Dim XM(IPMD), YM(IPMD), ZM(IPMD) As Single
    ''' <summary>
    ''' Colour from 0 to 255. TXTR overwrites these at each textured hit.
    ''' </summary>
    Dim IR(IPMD), IG(IPMD), IB(IPMD) As Integer
    Dim IOMD As Integer = IPMD, IAMD As Integer = 20
    Dim IBMD As Integer = 20, IOBMD As Integer = IPMD
    ''' <summary>
    ''' MAND(s, k) lists the primitives whose insides are intersected to form solid s, and IANDMX(s)
    ''' is their count.
    ''' </summary>
    Dim MAND(IOMD, IAMD) As Integer, IANDMX(IOMD) As Integer
    ''' <summary>
    ''' MBV(b) is the bounding primitive of group b, where 99 or above means none. MOR(b, k) lists
    ''' the solids in that group, and IORBMX(b) is their count.
    ''' </summary>
    Dim MBV(IBMD), MOR(IBMD, IOBMD), IORBMX(IBMD) As Integer
    ''' <summary>
    ''' The arrays take their size from IXMX when the form is built. INITPR later reuses IXMX as the
    ''' last column index.
    ''' </summary>
    Dim IXMX As Integer = 640, ILVLMX As Integer = 20
    Dim IRED(IXMX), IGRN(IXMX), IBLU(IXMX) As Integer
    ''' <summary>
    ''' Stack of pending refracted rays, using slots 1 to ISTACK. Each slot holds the ray's origin,
    ''' direction, energy, primitive, inside flag and depth.
    ''' </summary>
    Dim SCX(ILVLMX), SCY(ILVLMX), SCZ(ILVLMX), SVX(ILVLMX), SVY(ILVLMX), SVZ(ILVLMX) As Single
    Dim SENGY(ILVLMX) As Single
    Dim IPRS(ILVLMX), IOUTS(ILVLMX), ILVLS(ILVLMX) As Integer

    ''' <summary>
    ''' Camera from the file. Rays start at R + D·VPNA, so R is the point looked at and VPNA points
    ''' from it toward the eye. WDU is the screen width in world units.
    ''' </summary>
    Dim RX, RY, RZ, VPNAX, VPNAY, VPNAZ, D, WDU As Single
    Dim IXMX1, IYMX1, IYSMX, ILG, NLG As Integer
    Dim LGTSX, LGTSY, LGTSZ, LGT As Single
    Dim ILVL, KPRP, IPR, IPRMX, IOR, IORMX, MB, MA, IAND As Integer
    ''' <summary>
    ''' IOUT is 1 for a ray outside solids and -1 for one that RAYST sent across a refracting
    ''' surface. CROSSP and NORMAL multiply it into the side sign.
    ''' </summary>
    Dim IBV, IBVMX, IORB, IX, IY, IYMX, IXMX2, IYMX2, IOUT As Integer
    Dim ISTACK, IPULL, IPUSH As Integer
    Dim YS, YMXH, VNY2, DD, VBX, VBY, VBZ, DDNX, DDNY, DDNZ, VLX, VLY, VLZ As Single
    Dim XS, XMXH, CX, CY, CZ, CXI, CYI, CZI, VAN, VAX, VAY, VAZ, ULX, ULY, ULZ As Single
    Dim VX, VY, VZ, NX, NY, NZ, ENERGY, RD, GR, BL, COST, COS2, N_PL As Single
    Dim EZ As Single
    Dim A, B, C As Single
    Dim VPNN, VPNX, VPNY, VPNZ, FX, LAX, LAY, LAZ, LAN, EPS1, EPS2, DGR As Single
    Dim THX, THY, THZ, CSX, CSY, CSZ, SNX, SNY, SNZ As Single
    Dim UAX, UAY, UAZ, NAX, NAY, NAZ As Single
    ''' <summary>
    ''' Scratch shared by CROSS, SHADOW, CROSSP and INSIDE. CROSSP reads IPRA, CX.., VX.. and IOUT,
    ''' and leaves T, ICROSS and, for boxes, ISBOX. INSIDE reads IPRB and XIN..ZIN and leaves INSD.
    ''' </summary>
    Dim TMN, T, TIN, XIN, YIN, ZIN, CX1, CY1, CZ1 As Single
    Dim IPRA, IPRB, IPRX, IANDB, INSD, ISBOX, ISBOXX, ICROSS, ISGO As Integer
    Dim VN, CMX, CMY, CMZ, AC, BC, CC, DC, SGVX, SGVY, SGVZ As Single
    Dim VXdbl, VYdbl, VZdbl, CMXdbl, CMYdbl, CMZdbl As Double
    Dim Adbl, Bdbl, C_dbl, ACdbl, BCdbl, CCdbl, DCdbl As Double
    Dim AXYdbl, AYZdbl, AZXdbl As Double
    Dim FINSD, AMB, LX, LY, LZ, SR, COSTH, BRIGHT, BRE, DIFF As Single
    Dim HAX, HAY, HAZ, HAN, HX, HY, HZ, COSBT, HL As Single
    Dim ISG, IRP, IGP, IBP As Integer
    Dim AXY, AYZ, AZX As Single
    Dim NAN, NN, VXT, VYT, VZT, DTXTR, DTXTR2, TH As Single
    Dim N, NCP2, NCOSP, SA, SB, TR As Single
    Dim N2COST As Single
    Dim IOUTA, ITX, JCOLR As Integer
    Dim ENGYA, ENGYP, CPW, PX, PY, PZ, VXA, VYA, VZA As Single
    Dim IOUTT As Integer

    Private Sub RayTracing3_Load(ByVal sender As System.Object, _
                ByVal e As System.EventArgs) Handles MyBase.Load
        ' Status 0 makes the first paint draw the title.
        Status = 0
        ProcessingSw = 0
        PictureBox1.Refresh()
    End Sub

    Public Sub PictureBox1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        ' RT_title draws through g, so g must be set from this paint before it is called.
        g = e.Graphics
        Dim FileNoWid As Integer
        Dim DataStr As String
        Select Case Status
            Case 0 'title draw
                Using RingPen As New Pen(Color.Red, 20)
                    g.DrawEllipse(RingPen, 120, 40, 400, 400)
                End Using
                TextBox1.Text = "タイトル画面作成中．．．"
                TextBox1.Refresh()
                RT_title()
                Using TitleFont As New Font("ＭＳゴシック", 24), BigFont As New Font("ＭＳゴシック", 40)
                    g.DrawString("３次元グラフィックス：", TitleFont, _
                           Brushes.AntiqueWhite, New PointF(40, 20))
                    g.DrawString("ＲａｙＴｒａｃｉｎｇ", BigFont, _
                           Brushes.AntiqueWhite, New PointF(60, 60))
                End Using
                TextBox1.Text = "タイトル画面完了"
                TextBox1.Refresh()
                ' Leaving oldStatus at 0 makes the next paint render even when scene 1 is
                ' selected.
                oldStatus = Status
                Status = 1
                'RT main  (new update status)
            Case Else
                ' A paint that arrives while a render is running returns at once.
                If ProcessingSw = 1 Then Exit Sub  '    次のマウスボタン(時間短い場合)
                ProcessingSw = 1
                'if button 1click, review data
                Select Case ReviewSw
                    ' Set by Button1: renders the current scene again, for example with new
                    ' rotation or shift values.
                    Case 1
                        Try
                            RT_main(e)
                        Finally
                            ' A render that throws, as on a bad scene file, still clears the flag.
                            ProcessingSw = 0
                        End Try
                        ReviewSw = 0
                    Case 0
                        DataStr = ListBox1.Text
                        ' With nothing selected, " 1, VB01.txt" is used. Removing everything after
                        ' the first two characters leaves " 1", which Val turns into 1.
                        If Len(DataStr) = 0 Then DataStr = " 1, VB01.txt"
                        FileNoWid = Len(DataStr) - 2
                        NewStatus = Val(DataStr.Remove(2, FileNoWid))
                        ' The scene is rendered only when the entry's number differs from Status,
                        ' or on the first render after the title.
                        If (NewStatus <> Status) Or oldStatus = 0 Then
                            Try
                                RT_main(e)
                            Finally
                                ProcessingSw = 0
                            End Try
                            oldStatus = Status
                            Status = NewStatus
                        Else
                            ' The same scene was asked for again, so a prompt is shown instead of
                            ' rendering.
                            TextBox1.Text = "違う入力を選択(反転)して下さい→"
                            TextBox1.Refresh()
                        End If
                        ProcessingSw = 0
                    Case Else
                End Select
        End Select
    End Sub


    ''' <summary>
    ''' Fills a 640×480 area one pixel at a time. Red falls with the row, while blue and alpha
    ''' change with the column. At I = 479 and J = 639, R = 240 - 239.5 rounds to 0, B = 60.25
    ''' becomes 60, and alpha = 223.75 becomes 224.
    ''' </summary>
    Sub RT_title()
        Dim I, J, R, B As Integer
        Dim S, Y As Single
        Dim crvfix As Color
        For I = 0 To 479
            TextBox2.Text = Str(I)     ' 表示文字列の更新
            TextBox2.Refresh()             ' 文字列描画
            R = 240 - I / 2    'red fix
            Y = I
            For J = 0 To 639
                S = J         'line state
                B = 220 - J / 4
                ' F ranges up to (639·12 + 479·16)/64 ≈ 239.6, so it stays within FromArgb's
                ' 0–255.
                Dim F As Integer = (J * 12 + I * 16) / 64
                crvfix = Color.FromArgb(J / 4 + 64, R, F, B)
                Using LinePen As New Pen(crvfix)
                    g.DrawLine(LinePen, S, Y, S + 1, Y)
                End Using
            Next J
        Next I
    End Sub

    'Button Push
    Private Sub JobStart_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs)
        ' Ignored during a render. Otherwise the repaint follows the Status/ReviewSw rules in the
        ' paint handler.
        If ProcessingSw = 1 Then Exit Sub
        PictureBox1.Refresh()
    End Sub

    Private Sub JobEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobEnd.Click
        End
    End Sub

    ''' <summary>
    ''' Choosing a new scene resets the rotation and shift boxes to 0 before the repaint renders it.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ProcessingSw = 1 Then Exit Sub
        TextBox3.Text = "0"
        TextBox3.Refresh()
        TextBox4.Text = "0"
        TextBox4.Refresh()
        PictureBox1.Refresh()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ProcessingSw = 1 Then Exit Sub
        ReviewSw = 1
        PictureBox1.Refresh()
    End Sub

    Public Sub RT_main(ByVal e As System.Windows.Forms.PaintEventArgs)
        'start main program
        IYSMX = 479  'IYMX-IY
        Try
            Call DATAIN()
        Finally
            ' This closes the scene file also when its reading fails.
            FileClose()
        End Try
        ' INITPR must run after DATAIN, because it normalizes the arrays DATAIN filled and reads
        ' NLG and IPRMX.
        Call INITPR()
        ' Samples are half a unit apart. With IXMX1 = 640, INITPR gives IXMX = 639 and XMXH =
        ' 319.5, IXMX2 = 1279, and XS runs from -319.5 to 320.
        IXMX2 = IXMX1 * 2 - 1
        IYMX2 = IYMX1 * 2 - 1
        For IY = 0 To IYMX2
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            YS = IY * 0.5 - YMXH
            ' The row's part of the ray direction is -DD·VPN + YS·VL. Adding XS·UL per column
            ' gives a vector whose squared length is DD² + YS² + XS², since VPN, UL and VL are
            ' orthonormal.
            VNY2 = DD * DD + YS * YS
            VBX = -DDNX + YS * VLX
            VBY = -DDNY + YS * VLY
            VBZ = -DDNZ + YS * VLZ
            For IX = 0 To IXMX2
                XS = IX * 0.5 - XMXH
                CX = CXI
                CY = CYI
                CZ = CZI
                VAN = Math.Sqrt(VNY2 + XS * XS)
                VAX = VBX + XS * ULX
                VAY = VBY + XS * ULY
                ' UL lies in the xy plane (ULZ is never set and stays zero), so XS adds nothing to
                ' z.
                VAZ = VBZ
                VX = VAX / VAN
                VY = VAY / VAN
                VZ = VAZ / VAN
                ' Each sample starts with full energy, a black colour, no current primitive, and
                ' the ray outside all solids.
                ENERGY = 1.0
                RD = 0 : GR = 0 : BL = 0
                IPR = -1
                IOUT = 1
                ILVL = 0
                ISTACK = 0
                IPULL = 0
' GoTo START100 jumps back to the While test. The current ray has IPULL = 1 by then, so the loop
' pops a stacked ray, or ends when the stack is empty.
START100:
                While ISTACK <> 0 Or IPULL = 0
                    If IPULL = 1 Then
                        Call PULL()
                        ISTACK -= 1
                    End If
                    IPULL = 1
                    ' A ray that hits nothing adds no colour, so the background stays black.
                    Call CROSS()
                    If ICROSS < 0 Then GoTo START100
                    Call RAYINT()
                    ' At the depth limit the hit is shaded but not followed further.
                    If ILVL = ILVLMX Then GoTo START100
                    ILVL += 1
                    Select Case KSF(IPR)
                        Case 1
                            ENERGY = 0.0
                            GoTo START100
                        ' RAYST may already have turned this ray into its reflection with IPULL =
                        ' 0. Its refracted part is stored for later.
                        Case 3
                            Call RAYST()
                            If IPUSH = 1 Then
                                ISTACK += 1
                                Call PUSH()
                            End If
                        Case Else
                            ' Mirror reflection: v' = v + 2(-v·n)n. For example, v = (0,0,-1) and
                            ' n = (0,0,1) give v' = (0,0,1). The ray goes on with IPULL = 0 unless
                            ' its energy has fallen below 0.1.
                            ENERGY = SREF(IPR) * ENERGY
                            If (ENERGY < 0.1) Then GoTo START100
                            COST = -(VX * NX + VY * NY + VZ * NZ)
                            COS2 = 2.0 * COST
                            VX = VX + COS2 * NX
                            VY = VY + COS2 * NY
                            VZ = VZ + COS2 * NZ
                            IPULL = 0
                    End Select
                End While
                'for optical range limit
                If RD > 255 Then RD = 255
                If GR > 255 Then GR = 255
                If BL > 255 Then BL = 255
                IRED(IX) = RD
                IGRN(IX) = GR
                IBLU(IX) = BL
                OUTP(e)
            Next IX
        Next IY
        TextBox1.Text = ListBox1.Text & "演算・表示完了"
        TextBox1.Refresh()
    End Sub


    ''' <summary>
    ''' Reads the scene file in this order: camera, screen size, the lights, the depth limit,
    ''' primitive records ended by -1, the solids, then the bounding groups.
    ''' </summary>
    Sub DATAIN()
        Dim fileNo As Integer
        Dim FName, DataStr As String
        Dim FileNoWid As Integer
        fileNo = FreeFile()
        DataStr = ListBox1.Text
        If Len(DataStr) = 0 Then DataStr = " 1, VB01.txt"
        FileNoWid = Len(DataStr) - 2
        NewStatus = Val(DataStr.Remove(2, FileNoWid))
        TextBox1.Text = DataStr & "入力、演算中"
        TextBox1.Refresh()
        ' Drops the first four characters, so " 1, VB01.txt" opens "VB01.txt".
        FName = DataStr.Remove(0, 4)

        FileOpen(fileNo, FName, OpenMode.Input)

        Input(fileNo, RX)
        Input(fileNo, RY)
        Input(fileNo, RZ)
        Input(fileNo, VPNAX)
        Input(fileNo, VPNAY)
        Input(fileNo, VPNAZ)
        Input(fileNo, D)
        Input(fileNo, WDU)
        Input(fileNo, IXMX1)
        Input(fileNo, IYMX1)
        Input(fileNo, NLG)
        For ILG = 1 To NLG   '  read NLG sets of light source controls
            Input(fileNo, LGTSX)
            Input(fileNo, LGTSY)
            Input(fileNo, LGTSZ)
            Input(fileNo, LGT)
            ' The stored vector is the negation of the file's direction. RAYINT lights a surface
            ' whose normal faces the file's direction, and SHADOW casts toward it.
            LGX(ILG) = -LGTSX : LGY(ILG) = -LGTSY : LGZ(ILG) = -LGTSZ
            LGA(ILG) = LGT
        Next
        '          +KPRP >20 ---> rotate to the XYZ
        Input(fileNo, ILVLMX)
        Input(fileNo, KPRP)
        IPR = 0
        ' The kind field of the next record doubles as the terminator. A value of -1 ends the
        ' list, and a kind above 20 means three angles follow.
        Do While KPRP <> -1
            IPR += 1
            KPR(IPR) = KPRP
            Input(fileNo, KSF(IPR))
            Input(fileNo, CAMB(IPR))
            Input(fileNo, CDIFF(IPR))
            Input(fileNo, SREF(IPR))
            Input(fileNo, ILGT(IPR))
            Input(fileNo, KPLGT(IPR))
            Input(fileNo, RFRIND(IPR))
            Input(fileNo, CTRNSP(IPR))
            Input(fileNo, KTX(IPR))
            Input(fileNo, DTX(IPR))
            Input(fileNo, ISGP(IPR))
            Input(fileNo, AP(IPR))
            Input(fileNo, BP(IPR))
            Input(fileNo, CP(IPR))
            Input(fileNo, XM(IPR))
            Input(fileNo, YM(IPR))
            Input(fileNo, ZM(IPR))
            Input(fileNo, IR(IPR))
            Input(fileNo, IG(IPR))
            Input(fileNo, IB(IPR))
            If KPRP > 20 Then
                Input(fileNo, DGX(IPR))
                Input(fileNo, DGY(IPR))
                Input(fileNo, DGZ(IPR))
            End If
            Input(fileNo, KPRP)
        Loop
        '     The data construction of the body is expanded from here.
        '     The figures are divided into simple convex bodies.
        '         --------------------------
        IPRMX = IPR
        ' Solids are lists of primitive numbers ended by -1, and an extra -1 ends them all. For
        ' example, "1 2 -1 3 -1 -1" gives solid 1 = {1, 2} and solid 2 = {3}.
        Input(fileNo, MB)
        IOR = 0
        Do While MB <> -1
            IOR = IOR + 1
            MA = MB
            IAND = 0
            Do While MA <> -1
                IAND = IAND + 1
                MAND(IOR, IAND) = MA
                Input(fileNo, MA)
            Loop
            IANDMX(IOR) = IAND
            Input(fileNo, MB)
        Loop
        IORMX = IOR
        '      ----
        Input(fileNo, MB)
        IBV = 0
        Do While MB <> -1
            IBV += 1
            MBV(IBV) = MB
            Input(fileNo, MA)
            IORB = 0
            Do While MA <> -1
                IORB += 1
                MOR(IBV, IORB) = MA
                Input(fileNo, MA)
            Loop
            IORBMX(IBV) = IORB
            Input(fileNo, MB)
        Loop
        IBVMX = IBV
        FileClose(fileNo)
    End Sub

    ''' <summary>
    ''' Prepares primitives, the camera basis and the light vectors. It is re-run after DATAIN for
    ''' each render, so the rotation and shift apply to the file's values each time.
    ''' </summary>
    Sub INITPR()
        For IPR = 1 To IPRMX
            KPRP = KPR(IPR)
            ' Strips the rotation marker, so later code sees only kinds 1 to 4.
            If KPRP > 20 Then IROTP(IPR) = 1 : KPR(IPR) = KPRP - 20 Else IROTP(IPR) = 0
            Select Case KPR(IPR)
                Case 1
                    A = AP(IPR) : B = BP(IPR) : C = CP(IPR)
                    ' Normalizes the plane normal; for example, (0,0,2) becomes (0,0,1). An
                    ' inverted plane gets its normal flipped and is then treated as a solid.
                    N_PL = 1.0 / Math.Sqrt(A * A + B * B + C * C)
                    If ISGP(IPR) < 0 Then
                        ISGP(IPR) = 1 : N_PL = -N_PL
                    End If
                    AP(IPR) = A * N_PL : BP(IPR) = B * N_PL : CP(IPR) = C * N_PL
                Case 3, 4
                    A = AP(IPR) : B = BP(IPR) : C = CP(IPR)
                    ' Semi-axis lengths become signed 1/a² values; for example, 2 becomes 0.25 and
                    ' -2 becomes -0.25. A zero stays zero, so that axis drops out of the equation.
                    If A <> 0 Then AP(IPR) = Math.Sign(A) / (A * A)
                    If B <> 0 Then BP(IPR) = Math.Sign(B) / (B * B)
                    If C <> 0 Then CP(IPR) = Math.Sign(C) / (C * C)
                    If IROTP(IPR) = 1 Then Call INITR()
            End Select
        Next

        RotRight = TextBox3.Text
        ShiftUp = TextBox4.Text
        RotTh = Val(RotRight)
        ' The rotation is clamped to ±180 degrees and applied about the z axis.
        If Math.Abs(RotTh) > 180 Then RotTh = 180 * Math.Sign(RotTh)
        Dim RotRad As Double
        RotRad = RotTh / 180.0 * Math.PI
        VPNX = VPNAX * Math.Cos(RotRad) - VPNAY * Math.Sin(RotRad)
        VPNY = VPNAX * Math.Sin(RotRad) + VPNAY * Math.Cos(RotRad)
        VPNAX = VPNX : VPNAY = VPNY
        ' Tilt example: VPN = (1,0,0) with a shift of 50 gives (1,0,0.5). Its length is about
        ' 1.118, so D grows by that factor and VPN becomes about (0.894, 0, 0.447).
        ShiftDz = Val(ShiftUp) / 100
        If Math.Abs(ShiftDz) > 0.5 Then ShiftDz = 0.5 * Math.Sign(ShiftDz)
        D_org = D
        VPNN = Math.Sqrt(VPNAX * VPNAX + VPNAY * VPNAY + VPNAZ * VPNAZ)
        VPNX = VPNAX / VPNN
        VPNY = VPNAY / VPNN
        VPNZ = VPNAZ / VPNN
        VPNN = Math.Sqrt(VPNX * VPNX + VPNY * VPNY + (VPNZ + ShiftDz) ^ 2)
        D = D * VPNN
        VPNX = VPNX / VPNN
        VPNY = VPNY / VPNN
        VPNZ = ((VPNZ + ShiftDz) / VPNN)

        ' Looking straight along z leaves no horizontal direction to derive, so a fixed screen
        ' basis is used.
        If (VPNX = 0.0) And (VPNY = 0.0) Then
            ULX = Math.Sign(VPNZ) : ULY = 0.0 : VLX = 0.0 : VLY = 1.0 : VLZ = 0.0
        Else
            ' UL is horizontal and perpendicular to VPN, and VL = VPN × UL. This makes VL's z
            ' equal to EZ, which is zero or more.
            EZ = Math.Sqrt(VPNX * VPNX + VPNY * VPNY)
            ULX = -VPNY / EZ : ULY = VPNX / EZ
            VLX = -VPNZ * ULY : VLY = VPNZ * ULX : VLZ = EZ
        End If

        IXMX = IXMX1 - 1 : IYMX = IYMX1 - 1

        ' FX converts world units to sample units. DD is the eye distance in sample units, and
        ' C(XI, YI, ZI) is the eye point where each ray starts.
        FX = IXMX / WDU
        DD = D * FX
        CXI = RX + D * VPNX
        CYI = RY + D * VPNY
        CZI = RZ + D * VPNZ
        DDNX = DD * VPNX : DDNY = DD * VPNY : DDNZ = DD * VPNZ
        XMXH = IXMX / 2.0 : YMXH = IYMX / 2.0
        'determine light source vector
        For ILG = 1 To NLG
            LAX = LGX(ILG) : LAY = LGY(ILG) : LAZ = LGZ(ILG)
            LAN = Math.Sqrt(LAX * LAX + LAY * LAY + LAZ * LAZ)
            LXA(ILG) = LAX / LAN : LYA(ILG) = LAY / LAN : LZA(ILG) = LAZ / LAN
        Next
        ' Tolerances scale with the scene width; for example, WDU = 10 gives 1e-4 and 2e-4. EPS2
        ' rejects hits too close to the ray origin, and EPS1 nudges a hit point past the surface.
        EPS1 = WDU * 0.00001 : EPS2 = WDU * 0.00002
    End Sub

    ''' <summary>
    ''' Turns angles in degrees into a rotation with rows U, V and N, and rewrites the diagonal
    ''' quadric as Rᵀ·diag(A,B,C)·R. The diagonal goes to AP/BP/CP and the cross terms to
    ''' AXYP/AYZP/AZXP. It borrows VAX..VAZ and NAX..NAZ as scratch, which is harmless only because
    ''' it runs before tracing.
    ''' </summary>
    Sub INITR()
        DGR = 0.0174533
        THX = DGX(IPR) * DGR : THY = DGY(IPR) * DGR : THZ = DGZ(IPR) * DGR
        CSX = Math.Cos(THX) : CSY = Math.Cos(THY) : CSZ = Math.Cos(THZ)
        SNX = Math.Sin(THX) : SNY = Math.Sin(THY) : SNZ = Math.Sin(THZ)
        UAX = CSY * CSZ : UAY = CSY * SNZ : UAZ = -SNY
        VAX = SNX * SNY * CSZ - CSX * SNZ
        VAY = SNX * SNY * SNZ + CSX * CSZ
        VAZ = SNX * CSY
        NAX = CSX * SNY * CSZ + SNX * SNZ
        NAY = CSX * SNY * SNZ - SNX * CSZ
        NAZ = CSX * CSY
        A = AP(IPR) : B = BP(IPR) : C = CP(IPR)
        AP(IPR) = UAX * UAX * A + VAX * VAX * B + NAX * NAX * C
        BP(IPR) = UAY * UAY * A + VAY * VAY * B + NAY * NAY * C
        CP(IPR) = UAZ * UAZ * A + VAZ * VAZ * B + NAZ * NAZ * C
        AXYP(IPR) = UAX * UAY * A + VAX * VAY * B + NAX * NAY * C
        AYZP(IPR) = UAY * UAZ * A + VAY * VAZ * B + NAY * NAZ * C
        AZXP(IPR) = UAZ * UAX * A + VAZ * VAX * B + NAZ * NAX * C
    End Sub

    ''' <summary>
    ''' Finds the nearest hit along the ray. It leaves ICROSS = 1 with IPR, ISBOX and CX1..CZ1
    ''' describing the hit, or ICROSS = -1 on a miss. TMN starts at 1e10 as "no hit yet".
    ''' </summary>
    Sub CROSS()
        TMN = 1.0E+10
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            ' A bounding primitive that is missed from outside it, or lies beyond the best hit so
            ' far, skips its whole group.
            If IPRA < 99 Then
                Call CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    Call INSIDE()
                    If INSD < 0 Then Continue For
                ElseIf T >= TMN Then
                    Continue For
                End If
            End If
            For IORB = 1 To IORBMX(IBV)
                IOR = MOR(IBV, IORB)
                For IAND = 1 To IANDMX(IOR)
                    IPRA = MAND(IOR, IAND)
                    ' A ray just leaving an outward plane or box cannot meet that surface again,
                    ' so it is skipped. Refracting ones are still tested, because a ray that
                    ' entered them must find their far side.
                    If (IPRA = IPR And ISGP(IPRA) > 0 And KPR(IPRA) < 3 And KSF(IPRA) <> 3) Then Continue For
                    Call CROSSP()
                    If ICROSS < 0 Then Continue For
                    ' Each hit point is moved EPS1 past the surface, so the inside tests below do
                    ' not sit exactly on it.
                    TIN = T + EPS1
                    If TIN >= TMN Then Continue For

                    XIN = VX * TIN + CX : YIN = VY * TIN + CY : ZIN = VZ * TIN + CZ
                    ' When a refracting primitive is hit from inside, the hit is taken without
                    ' testing the other members of its solid.
                    If KSF(IPRA) = 3 And IOUT = -1 Then
                    Else
                        ' A hit counts only if the point lies inside every other primitive of the
                        ' same solid. This is what carves out intersections such as a lens from
                        ' two spheres.
                        For IANDB = 1 To IANDMX(IOR)
                            If IANDB <> IAND Then
                                IPRB = MAND(IOR, IANDB)
                                Call INSIDE()
                                If INSD < 0 Then GoTo NEXTIAND
                            End If
                        Next
                    End If
                    TMN = TIN
                    CX1 = XIN : CY1 = YIN : CZ1 = ZIN
                    IPRX = IPRA
                    ISBOXX = ISBOX
NEXTIAND:
                Next
            Next
        Next
        ' TMN still at its start value means no primitive was hit.
        If (TMN = 1.0E+10) Then
            ICROSS = -1
        Else
            ICROSS = 1
            IPR = IPRX
            ISBOX = ISBOXX
        End If
    End Sub

    ''' <summary>
    ''' Intersects the ray C + tV with primitive IPRA and returns T and ICROSS. ISGO = ISGP·IOUT
    ''' flips which side counts as the front, for inverted solids or rays travelling inside.
    ''' </summary>
    Sub CROSSP()
        CMX = CX - XM(IPRA) : CMY = CY - YM(IPRA) : CMZ = CZ - ZM(IPRA)
        A = AP(IPRA) : B = BP(IPRA) : C = CP(IPRA)
        ISGO = ISGP(IPRA) * IOUT : ICROSS = 1
        Select Case KPR(IPRA)
            Case 1
                ' Plane example: n = (0,0,1) through the origin, C = (0,0,5), V = (0,0,-1) and
                ' ISGO = 1 give VN = 1 and T = 5. VN ≤ 0 means the ray faces the back side, which
                ' counts as a miss.
                VN = -(VX * A + VY * B + VZ * C) * ISGO
                If VN <= 0 Then
                    ICROSS = -1
                Else
                    T = (CMX * A + CMY * B + CMZ * C) / VN * ISGO
                    If T <= EPS2 Then ICROSS = -1
                End If
            ' Box: for each axis in x, y, z order, take the near face (or the far face when ISGO
            ' is negative) and accept it if the point lies within the other two half-sizes. ISBOX
            ' records which axis NORMAL should use.
            Case 2
                If VX = 0 Then
                Else
                    SGVX = ISGO * Math.Sign(VX)
                    If (SGVX > 0) Then T = (-CMX - A) / VX Else T = (-CMX + A) / VX
                    If (Math.Abs(VY * T + CMY) > B) Then
                    ElseIf (Math.Abs(VZ * T + CMZ) > C) Then
                    Else
                        If (T > EPS2) Then
                            ISBOX = 1 : Exit Select
                        Else
                            ICROSS = -1 : Exit Select
                        End If
                    End If
                End If
                If VY = 0 Then
                Else
                    SGVY = ISGO * Math.Sign(VY)
                    If (SGVY > 0) Then T = (-CMY - B) / VY Else T = (-CMY + B) / VY
                    If (Math.Abs(VX * T + CMX) > A) Then
                    ElseIf (Math.Abs(VZ * T + CMZ) > C) Then
                    Else
                        If (T > EPS2) Then
                            ISBOX = 2 : Exit Select
                        Else
                            ICROSS = -1 : Exit Select
                        End If
                    End If
                End If
                If VZ = 0 Then
                    ICROSS = -1
                Else
                    SGVZ = ISGO * Math.Sign(VZ)
                    If (SGVZ > 0) Then T = (-CMZ - C) / VZ Else T = (-CMZ + C) / VZ
                    If (Math.Abs(VX * T + CMX) > A) Then
                    ElseIf (Math.Abs(VY * T + CMY) > B) Then
                    Else
                        If (T > EPS2) Then
                            ISBOX = 3 : Exit Select
                        Else
                            ICROSS = -1 : Exit Select
                        End If
                    End If
                    ' Reached only when no face matched, so it is a miss.
                    ICROSS = -1
                End If
            Case 3
                ' The quadric gives AC·t² + 2·BC·t + CC = 0. For a unit sphere at the origin with
                ' C = (0,0,5) and V = (0,0,-1): AC = 1, BC = -5, CC = 24, DC = 1, so T = (5 - 1)/1
                ' = 4, the entry point.
                AC = VX * VX * A + VY * VY * B + VZ * VZ * C
                BC = CMX * VX * A + CMY * VY * B + CMZ * VZ * C
                CC = CMX * CMX * A + CMY * CMY * B + CMZ * CMZ * C - 1.0
                If (IROTP(IPRA)) Then
                    AXY = AXYP(IPRA) : AYZ = AYZP(IPRA) : AZX = AZXP(IPRA)
                    AC = AC + 2.0 * (VX * VY * AXY + VY * VZ * AYZ + VZ * VX * AZX)
                    BC = BC + (CMX * VY + CMY * VX) * AXY + (CMY * VZ + CMZ * VY) * AYZ + (CMZ * VX + CMX * VZ) * AZX
                    CC = CC + 2.0 * (CMX * CMY * AXY + CMY * CMZ * AYZ + CMZ * CMX * AZX)
                End If
                ' A ray along a left-out axis, as along a cylinder, gives AC = 0 and meets no wall.
                DC = BC * BC - AC * CC
                If DC < 0 Or AC = 0 Then
                    ICROSS = -1
                Else
                    ' ISGO > 0 takes the smaller root, where the ray enters; a ray inside takes
                    ' the larger root, where it exits.
                    If ISGO > 0 Then T = (-BC - Math.Sqrt(DC)) / AC Else T = (-BC + Math.Sqrt(DC)) / AC
                    If (T <= EPS2) Then ICROSS = -1
                End If
            Case 4
                ' The same solve as kind 3, but without the -1 term and in Double. Products of
                ' coordinates and 1/a² values can lose too much precision in Single.
                VXdbl = VX : VYdbl = VY : VZdbl = VZ
                CMXdbl = CMX : CMYdbl = CMY : CMZdbl = CMZ
                Adbl = A : Bdbl = B : C_dbl = C

                ACdbl = VXdbl * VXdbl * Adbl + VYdbl * VYdbl * Bdbl + VZdbl * VZdbl * C_dbl
                BCdbl = CMXdbl * VXdbl * Adbl + CMYdbl * VYdbl * Bdbl + CMZdbl * VZdbl * C_dbl
                CCdbl = CMXdbl * CMXdbl * Adbl + CMYdbl * CMYdbl * Bdbl + CMZdbl * CMZdbl * C_dbl

                If (IROTP(IPRA)) Then
                    AXYdbl = AXYP(IPRA) : AYZdbl = AYZP(IPRA) : AZXdbl = AZXP(IPRA)
                    ACdbl = ACdbl + 2.0 * (VXdbl * VYdbl * AXYdbl + VYdbl * VZdbl * AYZdbl + VZdbl * VXdbl * AZXdbl)
                    BCdbl = BCdbl + (CMXdbl * VYdbl + CMYdbl * VXdbl) * AXYdbl + (CMYdbl * VZdbl + CMZdbl * VYdbl) * AYZdbl _
                            + (CMZdbl * VXdbl + CMXdbl * VZdbl) * AZXdbl
                    CCdbl = CCdbl + 2.0 * (CMXdbl * CMYdbl * AXYdbl + CMYdbl * CMZdbl * AYZdbl + CMZdbl * CMXdbl * AZXdbl)
                End If
                AC = ACdbl
                BC = BCdbl
                CC = CCdbl
                ' With no t² term the equation is linear, 2·BC·t + CC = 0, so t = -CC/(2·BC).
                If (AC = 0.0) Then
                    If (BC = 0.0) Then
                        ICROSS = -1
                    Else
                        T = -CC / (2.0 * BC)
                        If (T <= EPS2) Then ICROSS = -1
                    End If
                Else
                    DCdbl = BCdbl * BCdbl - ACdbl * CCdbl
                    DC = DCdbl
                    If (DC < 0) Then
                        ICROSS = -1
                    Else
                        If (ISGO > 0) Then T = (-BC - Math.Sqrt(DC)) / AC _
                            Else T = (-BC + Math.Sqrt(DC)) / AC
                        If (T <= EPS2) Then ICROSS = -1
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Tests point XIN..ZIN against primitive IPRB. INSD &gt; 0 means inside, INSD &lt; 0 means
    ''' outside, and 0 on the surface is not treated as outside by callers.
    ''' </summary>
    Sub INSIDE()
        CMX = XIN - XM(IPRB) : CMY = YIN - YM(IPRB) : CMZ = ZIN - ZM(IPRB)
        ISG = ISGP(IPRB)
        Select Case KPR(IPRB)
            Case 1
                ' Points on the side opposite the plane normal count as inside, matching a normal
                ' that points outward.
                INSD = -Math.Sign(AP(IPRB) * CMX + BP(IPRB) * CMY + CP(IPRB) * CMZ)
                Exit Sub
            Case 2
                ' Start by assuming outside (-ISG). Leaving the box on any axis keeps that result;
                ' passing all three gives ISG.
                INSD = -ISG
                If (Math.Abs(CMX) > AP(IPRB)) Then Exit Sub
                If (Math.Abs(CMY) > BP(IPRB)) Then Exit Sub
                If (Math.Abs(CMZ) > CP(IPRB)) Then Exit Sub
                INSD = ISG
                Exit Sub
            Case 3
                ' Negative F means inside an ellipsoid-type quadric. Multiplying by ISG swaps
                ' inside and outside for inverted solids.
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) + _
                            CMZ * CMZ * CP(IPRB) - 1.0
                If (IROTP(IPRB)) Then FINSD = FINSD + 2.0 * _
                    (CMX * CMY * AXYP(IPRB) + CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
            Case 4
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) + CMZ * CMZ * CP(IPRB)
                If (IROTP(IPRB)) Then
                    FINSD = FINSD + 2.0 * _
                      (CMX * CMY * AXYP(IPRB) + CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                    INSD = -Math.Sign(ISG * FINSD)
                    Exit Sub
                End If
            ' Any other kind leaves INSD at its previous value.
            Case Else
                Exit Sub
        End Select
        INSD = -Math.Sign(ISG * FINSD)
    End Sub

    ''' <summary>
    ''' Moves the ray origin to the hit point and adds colour for this hit. It also sets COST,
    ''' NCOSP, N and TR through SRTR, which RAYST uses afterwards; SHADOW leaves these values
    ''' untouched.
    ''' </summary>
    Sub RAYINT()

        CX = CX1 : CY = CY1 : CZ = CZ1
        Call NORMAL()
        If (KTX(IPR)) Then Call TXTR()
        If (KSF(IPR) = 1) Then
            SR = 0
        ElseIf (KSF(IPR) = 2) Then
            SR = SREF(IPR)
        Else
            Call SRTR()
        End If
        IRP = IR(IPR) : IGP = IG(IPR) : IBP = IB(IPR)

        ' Ambient is added once per hit. Every term is scaled by ENERGY, so colour from later
        ' bounces counts less.
        AMB = CAMB(IPR) * ENERGY : RD = RD + AMB * IRP : GR = GR + AMB * IGP
        BL = BL + AMB * IBP
        For ILG = 1 To NLG
            LX = LXA(ILG) : LY = LYA(ILG) : LZ = LZA(ILG)
            ' COSTH is the cosine between the normal and the direction toward the light. A
            ' negative value means the surface faces away, so it gets neither diffuse light nor a
            ' highlight.
            LGT = LGA(ILG) : COSTH = -(NX * LX + NY * LY + NZ * LZ)
            BRIGHT = 1.0
            If (COSTH < 0) Then
                BRIGHT = 0
            Else
                Call SHADOW()
                If BRIGHT = 0 Then GoTo skip_diffuse
                BRE = LGT * BRIGHT * ENERGY
                DIFF = CDIFF(IPR) * COSTH * BRE
                RD = RD + DIFF * IRP : GR = GR + DIFF * IGP : BL = BL + DIFF * IBP
            End If
skip_diffuse:
            If (SR = 0) Then Continue For
            If (ILGT(IPR) = 0 Or BRIGHT = 0) Then Continue For
            ' Half vector between the directions toward the light and toward the eye. The
            ' highlight grows as the normal lines up with it.
            HAX = -(LX + VX) : HAY = -(LY + VY) : HAZ = -(LZ + VZ)
            HAN = Math.Sqrt(HAX * HAX + HAY * HAY + HAZ * HAZ)
            HX = HAX / HAN : HY = HAY / HAN : HZ = HAZ / HAN
            COSBT = NX * HX + NY * HY + NZ * HZ
            If (COSBT <= 0) Then Continue For
            ' The highlight is added equally to all three channels, so it is white whatever the
            ' primitive's colour.
            HL = SR * Math.Pow(COSBT, KPLGT(IPR)) * BRE * ILGT(IPR)
            RD = RD + HL : GR = GR + HL : BL = BL + HL
        Next
    End Sub

    ''' <summary>
    ''' Sets the unit normal at CX..CZ, facing the side the ray came from (sign ISGO).
    ''' </summary>
    Sub NORMAL()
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
                ' The box normal is the hit axis, pointing against the ray. ISBOX comes from the
                ' CROSSP call that found this hit.
                Select Case ISBOX
                    Case 1
                        NX = -Math.Sign(VX)
                        NY = 0 : NZ = 0
                    Case 2
                        NY = -Math.Sign(VY)
                        NX = 0 : NZ = 0
                    Case 3
                        NZ = -Math.Sign(VZ)
                        NX = 0 : NY = 0
                End Select
            Case 3, 4
                ' For quadrics the normal is the gradient M·(P - centre), normalized. At the
                ' centre the gradient is zero, so NAN is set to 1 to avoid dividing by zero.
                NAX = CMX * AP(IPR)
                NAY = CMY * BP(IPR)
                NAZ = CMZ * CP(IPR)
                If (IROTP(IPR)) Then
                    AXY = AXYP(IPR) : AYZ = AYZP(IPR) : AZX = AZXP(IPR)
                    NAX = NAX + CMY * AXY + CMZ * AZX
                    NAY = NAY + CMZ * AYZ + CMX * AXY
                    NAZ = NAZ + CMX * AZX + CMY * AYZ
                End If
                NAN = Math.Sqrt(NAX * NAX + NAY * NAY + NAZ * NAZ)
                If (NAN = 0) Then NAN = 1.0
                NN = 1.0 / NAN * ISGO
                NX = NAX * NN
                NY = NAY * NN
                NZ = NAZ * NN
            Case Else
        End Select
    End Sub


    ''' <summary>
    ''' Casts a ray from the hit point toward light ILG. It sets BRIGHT to 0 for an opaque blocker,
    ''' or reduces it by CTRNSP for each refracting one. It temporarily takes over VX..VZ and IOUT
    ''' and restores them at the end.
    ''' </summary>
    Sub SHADOW()      '  find whether light source in its own shadow
        VXT = VX : VYT = VY : VZT = VZ
        VX = -LX : VY = -LY : VZ = -LZ
        IOUTA = IOUT : IOUT = 1
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            ' Lights are directions, so any hit along this ray counts, however far. That is why
            ' there is no TMN test here.
            If IPRA < 99 Then
                Call CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    Call INSIDE()
                    If INSD < 0 Then Continue For
                End If
            End If
            For IORB = 1 To IORBMX(IBV)
                IOR = MOR(IBV, IORB)
                For IAND = 1 To IANDMX(IOR)
                    IPRA = MAND(IOR, IAND)
                    ' The lit primitive is skipped whenever it is not inverted, whatever its kind.
                    If IPRA = IPR And ISGP(IPRA) > 0 Then Continue For
                    Call CROSSP()
                    If ICROSS < 0 Then Continue For
                    TIN = T + EPS1
                    XIN = VX * TIN + CX : YIN = VY * TIN + CY : ZIN = VZ * TIN + CZ
                    For IANDB = 1 To IANDMX(IOR)
                        If IANDB <> IAND Then
                            IPRB = MAND(IOR, IANDB)
                            Call INSIDE()
                            If INSD < 0 Then GoTo NEXTIAND
                        End If
                    Next
                    If KSF(IPRA) <> 3 Then
                        BRIGHT = 0
                        GoTo SHADOWEND
                    End If
                    ' Exit For leaves only the loop over this solid's members. Each refracting
                    ' solid therefore dims the light once, and the search goes on to the next
                    ' solid.
                    BRIGHT = CTRNSP(IPRA) * BRIGHT
                    Exit For
NEXTIAND:
                Next
            Next
        Next
SHADOWEND:
        VX = VXT : VY = VYT : VZ = VZT : IOUT = IOUTA
    End Sub

    ''' <summary>
    ''' Overwrites the primitive's colour from the hit position relative to its centre. Pattern 1 is
    ''' a green checkerboard in x and y, pattern 2 is six-colour stripes along y, and pattern 3 is a
    ''' green spiral around z.
    ''' </summary>
    Sub TXTR()
        DTXTR = DTX(IPR) : DTXTR2 = DTXTR * 2 : ITX = 1
        CMX = CX - XM(IPR) : CMY = CY - YM(IPR) : CMZ = CZ - ZM(IPR)
        Select Case KTX(IPR)
            Case 1
                ' Each axis flips the parity when it lies in the upper half of a 2·DTX cell. For
                ' example, with DTX = 1 and CMX = 1.5: 1.5 - 0·2 = 1.5 > 1, so the parity flips.
                If CMX - Int(CMX / DTXTR2) * DTXTR2 > DTXTR Then ITX = -ITX
                If CMY - Int(CMY / DTXTR2) * DTXTR2 > DTXTR Then ITX = -ITX
                If ITX = 1 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
            Case 2
                ' Bit 4 is green, bit 2 is red and bit 1 is blue. For example, JCOLR = 5 gives
                ' green and blue. Negative CMY can give 0 or a negative value, and adding 6 keeps
                ' the range 1 to 6.
                JCOLR = Int(CMY / DTXTR) Mod 6 + 1
                If JCOLR <= 0 Then JCOLR += 6
                IR(IPR) = 0 : IG(IPR) = 0 : IB(IPR) = 0
                If JCOLR >= 4 Then IG(IPR) = 255 : JCOLR -= 4
                If JCOLR >= 2 Then IR(IPR) = 255 : JCOLR -= 2
                If JCOLR = 1 Then IB(IPR) = 255
            Case 3
                ' Builds the angle around z in [0, 2π) from atan and quadrant fixes. The band
                ' parity then mixes height and angle, so eight bands wind once around per turn.
                If CMX <> 0 Then TH = Math.Atan(CMY / CMX) Else TH = Math.Sign(CMY) * 1.5708
                If CMX < 0 Then TH = TH + 3.14159
                If TH < 0 Then TH = TH + 6.28318
                If Math.Abs(Int(CMZ / DTXTR - 8 * TH / 6.28318) Mod 2) = 0 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Fresnel reflectance for unpolarized light: SR is the mean of the two polarization terms, and
    ''' TR = 1 - SR.
    ''' </summary>
    Sub SRTR()
        N = RFRIND(IPR) : If (IOUT = -1) Then N = 1.0 / N
        'cos of vx,vy,vz & normal is cost
        COST = -(VX * NX + VY * NY + VZ * NZ)
        NCP2 = N * N + COST * COST - 1.0
        ' A non-positive value means total internal reflection, so everything is reflected.
        If (NCP2 <= 0) Then SR = 1.0 : TR = 0.0 : Exit Sub
        NCOSP = Math.Sqrt(NCP2)
        ' Example: N = 1.5 and COST = 1 give NCOSP = 1.5. SA = (-0.5/2.5)² = 0.04 and SB =
        ' (0.75/3.75)² = 0.04, so SR = 0.04 and TR = 0.96.
        SA = ((COST - NCOSP) / (COST + NCOSP)) ^ 2.0
        N2COST = N * N * COST
        SB = ((N2COST - NCOSP) / (N2COST + NCOSP)) ^ 2
        SR = (SA + SB) / 2 : TR = 1 - SR
    End Sub

    ''' <summary>
    ''' Splits the ray at a refracting surface. The reflected part replaces the current ray when its
    ''' energy is at least 0.1. The transmitted part goes into PX..PZ and ENGYP, with IPUSH = 1
    ''' asking RT_main to stack it.
    ''' </summary>
    Sub RAYST()
        'start REFLECTION
        ENGYA = ENERGY
        VXA = VX : VYA = VY : VZA = VZ
        ENERGY = SR * ENGYA
        If (ENERGY < 0.1) Then
        Else
            COS2 = 2.0 * COST
            VX = VX + COS2 * NX : VY = VY + COS2 * NY : VZ = VZ + COS2 * NZ
            IPULL = 0
        End If
        'start refraction
        IPUSH = 0
        ENGYP = TR * ENGYA
        If (ENGYP < 0.1) Then Exit Sub
        ' The refracted direction is (V + (COST - NCOSP)·N)/N, computed from the incoming
        ' direction saved before reflection.
        CPW = COST - NCOSP
        PX = (VXA + CPW * NX) / N
        PY = (VYA + CPW * NY) / N
        PZ = (VZA + CPW * NZ) / N
        ' The stacked ray is on the other side of the surface, so its inside flag is flipped.
        IOUTT = -IOUT
        IPUSH = 1
    End Sub

    ''' <summary>
    ''' Stores the refracted ray in slot ISTACK, which RT_main has already incremented, so slots
    ''' start at 1.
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
    ''' Restores the ray in slot ISTACK, including its own depth. RT_main decrements ISTACK
    ''' afterwards.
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
    ''' Draws the current sample as a one-pixel line at column IX, flipping the row so that IY = 0
    ''' is at the bottom.
    ''' </summary>
    Sub OUTP(ByVal e As System.Windows.Forms.PaintEventArgs)
        g = e.Graphics
        Dim Ja, Jr, Jb, Jg As Integer
        Dim crvfix As Color
        Dim XE As Single
        Dim YS As Single
        Dim YE As Single
        YS = IYSMX - IY
        XE = IX + 0.1
        YE = YS + 0.1
        Ja = 255
        Jr = RD
        Jg = GR
        Jb = BL
        crvfix = Color.FromArgb(Ja, Jr, Jg, Jb)
        Using LinePen As New Pen(crvfix)
            g.DrawLine(LinePen, IX, YS, XE, YE)
        End Using
    End Sub
End Class
