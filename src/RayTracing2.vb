''' <summary>
''' Renders a ray-traced scene, read from a text file, into PictureBox1 after a title screen, one
''' step per Paint event. Each paint advances Status: first a red ring, then a gradient title, then
''' a render of the scene named by the selected ListBox1 entry. RT_main loads the scene (DATAIN) and
''' precomputes plane, quadric, camera and light values (INITPR). It then traces two samples per
''' unit along each image axis and draws each sample as one pixel. All routines share state through
''' class fields. CROSS finds the nearest hit, RAYINT shades it, and PUSH and PULL keep a stack of
''' refracted rays for later tracing.
''' </summary>
Public Class RayTracing2
    ''' <summary>
    ''' Holds the Graphics of the current Paint event; RT_title draws through it, so it is only
    ''' usable while a paint is in progress.
    ''' </summary>
    Dim g As Graphics
    ''' <summary>
    ''' Status is -1 before the first paint, 0 once the ring is drawn, 1 after the title, and
    ''' afterwards the number of the scene last rendered; oldStatus keeps the previous value, and 0
    ''' there marks the first render after the title.
    ''' </summary>
    Dim Status As Integer
    Dim oldStatus As Integer
    Dim NewStatus As Integer
    ''' <summary>
    ''' Set to 1 while a render runs; the Paint handler and JobStart both return early when it is
    ''' set, so a repaint cannot start a second render.
    ''' </summary>
    Dim ProcessingSw As Integer = 0
    ''' <summary>
    ''' Upper bound of the light arrays; lights are stored from index 1, so at most 20 fit.
    ''' </summary>
    Dim ILGMX As Integer = 20
    ''' <summary>
    ''' Per-light direction as read from the file but negated, so it points the way the light
    ''' travels, plus its intensity; LXA, LYA, LZA hold the same direction scaled to unit length by
    ''' INITPR.
    ''' </summary>
    Dim LGX(ILGMX), LGY(ILGMX), LGZ(ILGMX), LGA(ILGMX) As Single
    Dim LXA(ILGMX), LYA(ILGMX), LZA(ILGMX) As Single
    ''' <summary>
    ''' Upper bound of the per-primitive arrays; primitives are numbered from 1 in file order, so
    ''' index 0 stays unused.
    ''' </summary>
    Dim IPMD As Integer = 40
    ''' <summary>
    ''' KPR selects the shape: 1 plane, 2 axis-aligned box, 3 quadric with a constant term of -1, 4
    ''' quadric with none; values above 20 mark a rotated shape until INITPR subtracts 20. KSF 1
    ''' ends the ray after shading, 3 splits it by SRTR, and other values reflect it with the fixed
    ''' factor SREF.
    ''' </summary>
    Dim KPR(IPMD), KSF(IPMD) As Integer
    Dim CAMB(IPMD), CDIFF(IPMD), SREF(IPMD) As Single
    ''' <summary>
    ''' ILGT scales the white highlight and disables it at 0; KPLGT is the highlight exponent, and
    ''' RFRIND is the refractive index used by SRTR.
    ''' </summary>
    Dim ILGT(IPMD), KPLGT(IPMD) As Integer, RFRIND(IPMD) As Single
    ''' <summary>
    ''' CTRNSP is the factor a transparent primitive passes on to a shadow ray, DTX is the texture
    ''' cell size, and KTX is the texture kind (0 for none). ISGP chooses which side counts as
    ''' inside, with -1 inverting a box or quadric; for planes INITPR folds it into the normal and
    ''' resets it to 1.
    ''' </summary>
    Dim CTRNSP(IPMD), DTX(IPMD) As Single, KTX(IPMD), ISGP(IPMD) As Integer
    ''' <summary>
    ''' AP, BP, CP hold the plane normal, the box half-widths, or the quadric's diagonal
    ''' coefficients after INITPR.
    ''' </summary>
    Dim IROTP(IPMD) As Integer, AP(IPMD), BP(IPMD), CP(IPMD) As Single
    ''' <summary>
    ''' DGX, DGY, DGZ are rotation angles in degrees; AXYP, AYZP, AZXP are the off-diagonal quadric
    ''' coefficients that INITR fills for rotated shapes.
    ''' </summary>
    Dim DGX(IPMD), DGY(IPMD), DGZ(IPMD), AXYP(IPMD), AYZP(IPMD), AZXP(IPMD) As Single
    Dim XM(IPMD), YM(IPMD), ZM(IPMD) As Single
    ''' <summary>
    ''' Base colour, 0 to 255 per channel; TXTR overwrites these entries at each textured hit.
    ''' </summary>
    Dim IR(IPMD), IG(IPMD), IB(IPMD) As Integer
    Dim IOMD As Integer = IPMD
    Dim IAMD As Integer = 20
    Dim IBMD As Integer = 20
    Dim IOBMD As Integer = IPMD
    ''' <summary>
    ''' MAND(i, j) is the j-th primitive of AND group i, whose surface counts only where it lies
    ''' inside every other member. MBV is the bounding primitive of each volume (99 or more for
    ''' none), and MOR lists the AND groups inside that volume.
    ''' </summary>
    Dim MAND(IOMD, IAMD), IANDMX(IOMD), MBV(IBMD), MOR(IBMD, IOBMD) As Integer
    Dim IORBMX(IBMD) As Integer
    ''' <summary>
    ''' The initial 640 sizes IRED, IGRN and IBLU when the form is created; INITPR later stores
    ''' IXMX1 - 1 here, which leaves those arrays at their first size.
    ''' </summary>
    Dim IXMX As Integer = 640
    ''' <summary>
    ''' The initial 20 sizes the ray stack arrays when the form is created; DATAIN then replaces it
    ''' with the maximum reflection level read from the scene.
    ''' </summary>
    Dim ILVLMX As Integer = 20
    ''' <summary>
    ''' IRED, IGRN, IBLU keep the clamped colour of each sample in the current row. SCX through
    ''' ILVLS form the stack of pending refracted rays: origin, direction, energy, primitive, inside
    ''' flag and level.
    ''' </summary>
    Dim IRED(IXMX), IGRN(IXMX), IBLU(IXMX) As Integer, SCX(ILVLMX), SCY(ILVLMX) As Single
    Dim SCZ(ILVLMX), SVX(ILVLMX), SVY(ILVLMX), SVZ(ILVLMX), SENGY(ILVLMX) As Single
    Dim IPRS(ILVLMX), IOUTS(ILVLMX), ILVLS(ILVLMX) As Integer
    ''' <summary>
    ''' Camera values from the file: the eye sits at R + D·VPN and looks back along -VPN, and WDU is
    ''' the scene width that spans the image at distance D.
    ''' </summary>
    Dim RX, RY, RZ, VPNAX, VPNAY, VPNAZ, D, WDU As Single
    Dim IXMX1, IYMX1, IYSMX As Integer
    Dim ILG, NLG As Integer
    Dim LGTSX, LGTSY, LGTSZ, LGT As Single
    ''' <summary>
    ''' These counters are fields, not locals, so a routine looping over one must not call another
    ''' that loops over the same one; SHADOW runs only from RAYINT's light loop, after CROSS has
    ''' left its volume loop.
    ''' </summary>
    Dim ILVL, KPRP, IPR, IPRMX, IOR, IORMX, MB, MA, IAND, IBV, IBVMX, IORB As Integer
    Dim IX, IY As Integer
    Dim IYMX, IXMX2, IYMX2 As Integer
    Dim IOUT, ISTACK, IPULL, IPUSH As Integer
    Dim YS, YMXH, VNY2, DD, VBX, VBY, VBZ, DDNX, DDNY, DDNZ, VLX, VLY, VLZ As Single
    Dim XS, XMXH, CX, CY, CZ, CXI, CYI, CZI, VAN, VAX, VAY, VAZ, ULX, ULY, ULZ As Single
    ''' <summary>
    ''' VX, VY, VZ is the current unit ray direction and CX, CY, CZ its origin; NX, NY, NZ is the
    ''' normal at the hit, ENERGY the ray's weight, and RD, GR, BL the colour summed so far.
    ''' </summary>
    Dim VX, VY, VZ, NX, NY, NZ, ENERGY, RD, GR, BL As Single
    Dim COST, COS2, N_PL, A, B, C, EZ, VPNN, VPNX, VPNY, VPNZ As Single
    Dim FX, LAX, LAY, LAZ, LAN, EPS1, EPS2 As Single
    Dim DGR, THX, THY, THZ, CSX, CSY, CSZ, SNX, SNY, SNZ, UAX, UAY, UAZ As Single
    Dim NAX, NAY, NAZ As Single
    Dim TMN, T, TIN, XIN, YIN, ZIN, CX1, CY1, CZ1 As Single
    Dim IPRA, IPRB, IPRX, IANDB, INSD, ISBOX, ISBOXX, ICROSS, ISGO As Integer
    Dim VN, CMX, CMY, CMZ, AC, BC, CC, DC, SGVX, SGVY, SGVZ As Single
    Dim VXdbl, VYdbl, VZdbl, CMXdbl, CMYdbl, CMZdbl As Double
    Dim Adbl, Bdbl, C_dbl, ACdbl, BCdbl, CCdbl, DCdbl As Double
    Dim AXYdbl, AYZdbl, AZXdbl As Double
    Dim FINSD, AMB, LX, LY, LZ, SR, COSTH, BRIGHT, BRE, DIFF, HAX, HAY, HAZ As Single
    Dim HAN, HX, HY, HZ, COSBT, HL As Single
    Dim ISG, IRP, IGP, IBP As Integer
    Dim AXY, AYZ, AZX, NAN, NN As Single
    Dim VXT, VYT, VZT As Single
    Dim DTXTR, DTXTR2, TH, N, NCP2, NCOSP, SA, SB, TR, N2COST As Single
    Dim IOUTA, ITX, JCOLR As Integer
    Dim ENGYA, ENGYP, CPW, PX, PY, PZ, VXA, VYA, VZA As Single
    Dim IOUTT As Integer
    Private Sub RayTracing2_Load(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts the Paint state machine, so the first paint draws the ring.
        Status = -1
    End Sub
    ''' <summary>
    ''' Each Paint event performs one step: the ring, then the title on the next paint, then a
    ''' render of the selected scene on every later one.
    ''' </summary>
    Public Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        g = e.Graphics
        Dim NewS As String
        Dim RecLen As Integer
        Select Case Status
            Case -1
                TextBox1.Text = "タイトル画面実行ＯＫ？"
                TextBox1.Refresh()
                Using RingPen As New Pen(Color.Red, 20)
                    g.DrawEllipse(RingPen, 120, 40, 400, 400)
                End Using
                oldStatus = Status
                ' The title is drawn by the next Paint event, not by this one.
                Status = 0
            Case 0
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
                oldStatus = Status
                Status = 1
            Case Else
                ' Guards against re-entry while a render is drawing inside this same handler.
                If ProcessingSw = 1 Then Exit Sub
                ProcessingSw = 1
                NewS = ListBox1.Text
                ' An empty selection falls back to the first scene entry.
                If Len(NewS) = 0 Then NewS = " 1, VB01.txt"
                ' The scene number is the first two characters: for " 1, VB01.txt" the length is
                ' 12, Remove(2, 10) leaves " 1", and Val gives 1.
                RecLen = Len(NewS) - 2
                NewStatus = Val(NewS.Remove(2, RecLen))
                ' Right after the title, Status is 1 and oldStatus is 0, so the default entry 1
                ' still renders; later, re-selecting the scene just shown only posts a status
                ' message.
                If NewStatus <> Status Or oldStatus = 0 Then
                    Try
                        RT_main(e)
                    Finally
                        ' A render that throws, as on a bad scene file, still clears the flag.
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
    End Sub
    Public Sub RT_title()
        Dim IY, IX As Integer
        Dim RED As Integer
        Dim DCOLOR As Color
        ' Draws the 640×480 gradient one pixel-long line at a time, showing the row number in
        ' TextBox2 as each row starts.
        For IY = 0 To 479
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            RED = 240 - IY / 2
            For IX = 0 To 639
                ' FromArgb takes alpha first, then RED. Every channel stays within 0 to 255 over the
                ' 640×480 loop.
                DCOLOR = Color.FromArgb(IX / 4 + 64, RED, (IX * 12 + IY * 16) / 64, _
                        220 - IX / 4)
                Using LinePen As New Pen(DCOLOR, 1)
                    g.DrawLine(LinePen, CSng(IX), CSng(IY), CSng(IX + 1), CSng(IY))
                End Using
            Next
        Next
    End Sub
    Private Sub JobStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobStart.Click
        ' A click during a render is ignored; otherwise Refresh raises Paint, which renders the
        ' selected scene.
        If ProcessingSw = 1 Then Exit Sub
        PictureBox1.Refresh()
    End Sub
    Private Sub JobEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobEnd.Click
        End
    End Sub
    ''' <summary>
    ''' Renders the whole scene. DATAIN and INITPR must run first, because every sample reads the
    ''' camera basis, normalized lights and converted primitives they set up.
    ''' </summary>
    Public Sub RT_main(ByVal e As PaintEventArgs)
        IYSMX = 479
        Try
            ' FileClose in the Finally block runs whether the read succeeds or throws.
            DATAIN()
        Finally
            ' This closes the scene file also when its reading fails.
            FileClose()
        End Try
        INITPR()
        ' Two samples per unit across and down: IXMX1 = 320 gives IX from 0 to 639, with XS
        ' stepping by 0.5 from -159.5 to 160.
        IXMX2 = IXMX1 * 2 - 1
        IYMX2 = IYMX1 * 2 - 1
        For IY = 0 To IYMX2
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            ' Everything in the direction that does not depend on XS is computed once per row.
            YS = IY * 0.5 - YMXH
            VNY2 = DD * DD + YS * YS
            VBX = -DDNX + YS * VLX
            VBY = -DDNY + YS * VLY
            VBZ = -DDNZ + YS * VLZ
            For IX = 0 To IXMX2
                XS = IX * 0.5 - XMXH
                CX = CXI
                CY = CYI
                CZ = CZI
                ' VA = -DD·VPN + YS·VL + XS·UL; the three axes are orthonormal and UL has no z
                ' part, so VAN = sqrt(DD² + YS² + XS²) is its length and VAZ needs no XS term.
                VAN = Math.Sqrt(VNY2 + XS * XS)
                VAX = VBX + XS * ULX
                VAY = VBY + XS * ULY
                VAZ = VBZ
                VX = VAX / VAN
                VY = VAY / VAN
                VZ = VAZ / VAN
                ' Each sample starts at full energy from the eye, outside every solid, with an
                ' empty stack; IPR = -1 matches no primitive, so CROSS skips none on the first
                ' ray.
                ENERGY = 1
                RD = 0
                GR = 0
                BL = 0
                IPR = -1
                IOUT = 1
                ILVL = 0
                ISTACK = 0
                IPULL = 0
                ' IPULL = 0 means the current ray still has to be traced. A reflection sets it
                ' back to 0 to carry on in place; otherwise the loop pops the next refracted ray,
                ' or ends when the stack is empty.
                Do While ISTACK <> 0 Or IPULL = 0
                    If IPULL = 1 Then
                        PULL()
                        ISTACK = ISTACK - 1
                    End If
                    IPULL = 1
                    CROSS()
                    If ICROSS >= 0 Then
                        RAYINT()
                        ' At the level limit the hit is shaded but not followed, and since IPULL
                        ' stays 1 the loop pops or ends.
                        If ILVL <> ILVLMX Then
                            ILVL = ILVL + 1
                            If KSF(IPR) = 1 Then
                                ' IPULL stays 1, so this ray ends here.
                                ENERGY = 0
                            ElseIf KSF(IPR) <> 3 Then
                                ENERGY = SREF(IPR) * ENERGY
                                If ENERGY < 0.1 Then
                                    Continue Do
                                End If
                                ' Mirror reflection V' = V + 2(-V·N)N: for V = (0,0,-1) and N =
                                ' (0,0,1), COST is 1 and V' is (0,0,1).
                                COST = -(VX * NX + VY * NY + VZ * NZ)
                                COS2 = 2 * COST
                                VX = VX + COS2 * NX
                                VY = VY + COS2 * NY
                                VZ = VZ + COS2 * NZ
                                IPULL = 0
                            Else
                                ' A transparent surface continues the reflected ray in place and,
                                ' when enough energy is left, pushes the refracted ray onto the
                                ' stack.
                                RAYST()
                                If IPUSH = 1 Then
                                    ISTACK = ISTACK + 1
                                    PUSH()
                                End If
                            End If
                        End If
                    End If
                Loop
                ' Sums over several lights and bounces can exceed 255, so each channel is capped
                ' here.
                If RD > 255 Then RD = 255
                If GR > 255 Then GR = 255
                If BL > 255 Then BL = 255
                IRED(IX) = RD
                IGRN(IX) = GR
                IBLU(IX) = BL
                ' OUTP draws from RD, GR and BL directly, not from the row arrays.
                OUTP(e)
            Next
        Next IY
        TextBox1.Text = ListBox1.Text + "演算・表示完了"
        TextBox1.Refresh()
    End Sub
    ''' <summary>
    ''' Reads the scene file named by the selected entry, in this order: camera, lights, maximum
    ''' level, primitive records, AND groups, then volumes. Each list ends with -1.
    ''' </summary>
    Public Sub DATAIN()
        Dim F1 As Integer = FreeFile()
        Dim RecLen As Integer
        Dim SName As String
        Dim NewS As String
        NewS = ListBox1.Text
        If Len(NewS) = 0 Then NewS = " 1, VB01.txt"
        RecLen = Len(NewS) - 2
        NewStatus = Val(NewS.Remove(2, RecLen))
        TextBox1.Text = NewS + "入力、演算中"
        TextBox1.Refresh()
        ' Drops the first four characters, so " 1, VB01.txt" opens VB01.txt; entries must keep the
        ' two-character number, comma and space layout.
        SName = NewS.Remove(0, 4)
        FileOpen(F1, SName, OpenMode.Input)
        Input(F1, RX)
        Input(F1, RY)
        Input(F1, RZ)
        Input(F1, VPNAX)
        Input(F1, VPNAY)
        Input(F1, VPNAZ)
        Input(F1, D)
        Input(F1, WDU)
        Input(F1, IXMX1)
        Input(F1, IYMX1)
        Input(F1, NLG)
        For ILG = 1 To NLG
            Input(F1, LGTSX)
            Input(F1, LGTSY)
            Input(F1, LGTSZ)
            Input(F1, LGT)
            ' The file gives the direction toward the light; storing it negated makes -N·L the
            ' cosine that RAYINT uses.
            LGX(ILG) = -LGTSX
            LGY(ILG) = -LGTSY
            LGZ(ILG) = -LGTSZ
            LGA(ILG) = LGT
        Next ILG
        Input(F1, ILVLMX)
        Input(F1, KPRP)
        IPR = 0
        ' KPRP is the shape code of the next record, and -1 ends the list.
        Do While KPRP <> -1
            IPR = IPR + 1
            KPR(IPR) = KPRP
            Input(F1, KSF(IPR))
            Input(F1, CAMB(IPR))
            Input(F1, CDIFF(IPR))
            Input(F1, SREF(IPR))
            Input(F1, ILGT(IPR))
            Input(F1, KPLGT(IPR))
            Input(F1, RFRIND(IPR))
            Input(F1, CTRNSP(IPR))
            Input(F1, KTX(IPR))
            Input(F1, DTX(IPR))
            Input(F1, ISGP(IPR))
            Input(F1, AP(IPR))
            Input(F1, BP(IPR))
            Input(F1, CP(IPR))
            Input(F1, XM(IPR))
            Input(F1, YM(IPR))
            Input(F1, ZM(IPR))
            Input(F1, IR(IPR))
            Input(F1, IG(IPR))
            Input(F1, IB(IPR))
            ' Only rotated shapes, with codes above 20, carry the three angles.
            If KPRP > 20 Then
                Input(F1, DGX(IPR))
                Input(F1, DGY(IPR))
                Input(F1, DGZ(IPR))
            End If
            Input(F1, KPRP)
        Loop
        IPRMX = IPR
        ' Groups are primitive numbers ended by -1, and a lone -1 ends the list: "1 2 -1 3 -1 -1"
        ' gives group 1 = {1, 2} and group 2 = {3}.
        Input(F1, MB)
        IOR = 0
        Do While MB <> -1
            IOR = IOR + 1
            MA = MB
            IAND = 0
            Do While MA <> -1
                IAND = IAND + 1
                MAND(IOR, IAND) = MA
                Input(F1, MA)
            Loop
            IANDMX(IOR) = IAND
            Input(F1, MB)
        Loop
        IORMX = IOR
        ' Each volume is a bounding primitive (99 or more for none) followed by group numbers and
        ' -1: "5 1 2 -1 99 3 -1 -1" bounds groups 1 and 2 by primitive 5 and leaves group 3
        ' unbounded.
        Input(F1, MB)
        IBV = 0
        Do While MB <> -1
            IBV = IBV + 1
            MBV(IBV) = MB
            Input(F1, MA)
            IORB = 0
            Do While MA <> -1
                IORB = IORB + 1
                MOR(IBV, IORB) = MA
                Input(F1, MA)
            Loop
            IORBMX(IBV) = IORB
            Input(F1, MB)
        Loop
        IBVMX = IBV
        FileClose(F1)
    End Sub
    ''' <summary>
    ''' Converts primitives in place, builds the camera basis and unit light directions, and sets
    ''' the hit tolerances; it runs once per render, after DATAIN.
    ''' </summary>
    Public Sub INITPR()
        For IPR = 1 To IPRMX
            KPRP = KPR(IPR)
            ' Codes above 20 are flagged as rotated and reduced to their base shape code.
            If KPRP > 20 Then
                IROTP(IPR) = 1
                KPR(IPR) = KPRP - 20
            Else
                IROTP(IPR) = 0
            End If
            Select Case KPR(IPR)
                Case 1
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Scales the normal to unit length; a negative ISGP flips the normal once and
                    ' is reset to 1, so INSIDE needs no sign for planes.
                    N_PL = 1 / Math.Sqrt(A * A + B * B + C * C)
                    If ISGP(IPR) < 0 Then
                        ISGP(IPR) = 1
                        N_PL = -N_PL
                    End If
                    AP(IPR) = A * N_PL
                    BP(IPR) = B * N_PL
                    CP(IPR) = C * N_PL
                Case 3, 4
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Turns a semi-axis into a coefficient that keeps its sign: 2 becomes 0.25 and
                    ' -2 becomes -0.25; a 0 stays 0, leaving that axis out of the equation.
                    If A <> 0 Then AP(IPR) = Math.Sign(A) / (A * A)
                    If B <> 0 Then BP(IPR) = Math.Sign(B) / (B * B)
                    If C <> 0 Then CP(IPR) = Math.Sign(C) / (C * C)
                    ' INITR reads AP, BP and CP, so it must run after the conversion above, with
                    ' IPR set by this loop.
                    If IROTP(IPR) = 1 Then INITR()
            End Select
        Next IPR
        VPNN = Math.Sqrt(VPNAX * VPNAX + VPNAY * VPNAY + VPNAZ * VPNAZ)
        VPNX = VPNAX / VPNN
        VPNY = VPNAY / VPNN
        VPNZ = VPNAZ / VPNN
        ' A vertical view has no horizontal part to build UL from, so fixed axes are used.
        If VPNX = 0 And VPNY = 0 Then
            ULX = Math.Sign(VPNZ)
            ULY = 0
            VLX = 0
            VLY = 1
            VLZ = 0
        Else
            ' UL is the horizontal unit vector perpendicular to VPN, and VL = VPN × UL points
            ' upward: VPN = (1,0,0) gives UL = (0,1,0) and VL = (0,0,1).
            EZ = Math.Sqrt(VPNX * VPNX + VPNY * VPNY)
            ULX = -VPNY / EZ
            ULY = VPNX / EZ
            VLX = -VPNZ * ULY
            VLY = VPNZ * ULX
            VLZ = EZ
        End If
        IXMX = IXMX1 - 1
        IYMX = IYMX1 - 1
        ' FX is pixels per scene unit, and DD is D expressed in pixels, so pixel offsets XS and YS
        ' can be added to it directly.
        FX = IXMX / WDU
        DD = D * FX
        ' The eye is D along VPN from the point R.
        CXI = RX + D * VPNX
        CYI = RY + D * VPNY
        CZI = RZ + D * VPNZ
        DDNX = DD * VPNX
        DDNY = DD * VPNY
        DDNZ = DD * VPNZ
        XMXH = IXMX / 2
        YMXH = IYMX / 2
        For ILG = 1 To NLG
            LAX = LGX(ILG)
            LAY = LGY(ILG)
            LAZ = LGZ(ILG)
            LAN = Math.Sqrt(LAX * LAX + LAY * LAY + LAZ * LAZ)
            LXA(ILG) = LAX / LAN
            LYA(ILG) = LAY / LAN
            LZA(ILG) = LAZ / LAN
        Next ILG
        ' Both tolerances scale with the scene width. EPS1 nudges hit points past the surface;
        ' EPS2 is the smallest accepted T, so a ray does not hit the surface it starts on.
        EPS1 = WDU * 0.00001
        EPS2 = WDU * 0.00002
    End Sub
    ''' <summary>
    ''' Builds the rotation from the three angles in degrees, with DGR as π/180, and rotates the
    ''' quadric of primitive IPR. It also overwrites the shared fields VAX, VAY, VAZ and NAX, NAY,
    ''' NAZ, which RT_main and NORMAL recompute before each use.
    ''' </summary>
    Public Sub INITR()
        DGR = 0.0174533
        THX = DGX(IPR) * DGR
        THY = DGY(IPR) * DGR
        THZ = DGZ(IPR) * DGR
        CSX = Math.Cos(THX)
        CSY = Math.Cos(THY)
        CSZ = Math.Cos(THZ)
        SNX = Math.Sin(THX)
        SNY = Math.Sin(THY)
        SNZ = Math.Sin(THZ)
        ' U, V and N are where the x, y and z axes end up under rotations about x, then y, then z.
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
        ' The rotated coefficient matrix is R·diag(A,B,C)·Rᵀ; the diagonal goes back into AP, BP,
        ' CP and the off-diagonal entries into AXYP, AYZP, AZXP.
        AP(IPR) = UAX * UAX * A + VAX * VAX * B + NAX * NAX * C
        BP(IPR) = UAY * UAY * A + VAY * VAY * B + NAY * NAY * C
        CP(IPR) = UAZ * UAZ * A + VAZ * VAZ * B + NAZ * NAZ * C
        AXYP(IPR) = UAX * UAY * A + VAX * VAY * B + NAX * NAY * C
        AYZP(IPR) = UAY * UAZ * A + VAY * VAZ * B + NAY * NAZ * C
        AZXP(IPR) = UAZ * UAX * A + VAZ * VAX * B + NAZ * NAX * C
    End Sub
    ''' <summary>
    ''' Finds the nearest surface hit of the current ray over all volumes and groups. It leaves the
    ''' hit point, nudged by EPS1, in CX1, CY1, CZ1, sets IPR and ISBOX, and sets ICROSS to 1, or to
    ''' -1 when nothing is hit.
    ''' </summary>
    Public Sub CROSS()
        ' 1E10 is a sentinel for "no hit yet"; any real hit is closer.
        TMN = 10000000000.0#
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            If IPRA < 99 Then
                CROSSP()
                ' A bounding primitive missed from outside it, or one entered beyond the best hit
                ' so far, skips the whole object.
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
                    ' A ray leaving an outward-facing plane or box that is not transparent cannot
                    ' meet that same surface again, so the primitive it starts on is skipped.
                    If IPRA = IPR And ISGP(IPRA) > 0 And _
                    KPR(IPRA) < 3 And KSF(IPRA) <> 3 Then
                    Else
                        CROSSP()
                        If ICROSS >= 0 Then
                            ' EPS1 moves the point just past the surface, so the other members of
                            ' the group test it clearly on one side.
                            TIN = T + EPS1
                            If TIN >= TMN Then GoTo CROSSAND
                            XIN = VX * TIN + CX
                            YIN = VY * TIN + CY
                            ZIN = VZ * TIN + CZ
                            ' A ray travelling inside a transparent solid takes its next surface
                            ' without the group check.
                            If KSF(IPRA) = 3 And IOUT = -1 Then
                            Else
                                For IANDB = 1 To IANDMX(IOR)
                                    If IANDB <> IAND Then
                                        IPRB = MAND(IOR, IANDB)
                                        INSIDE()
                                        If INSD < 0 Then
                                            GoTo CROSSAND
                                        End If
                                    End If
                                Next IANDB
                            End If
                            ' Keeps the closest accepted hit; later candidates must beat TMN.
                            TMN = TIN
                            CX1 = XIN
                            CY1 = YIN
                            CZ1 = ZIN
                            IPRX = IPRA
                            ISBOXX = ISBOX
                        End If
                    End If
CROSSAND:
                Next IAND
            Next IORB
        Next IBV
        If TMN = 10000000000.0# Then
            ICROSS = -1
        Else
            ICROSS = 1
            IPR = IPRX
            ISBOX = ISBOXX
        End If
    End Sub
    ''' <summary>
    ''' Intersects the current ray with primitive IPRA and leaves the distance in T; ICROSS is -1
    ''' for a miss or for a hit no farther than EPS2. ISGO = ISGP·IOUT is negative when the ray runs
    ''' inside the solid, which picks the far root or face.
    ''' </summary>
    Public Sub CROSSP()
        CMX = CX - XM(IPRA)
        CMY = CY - YM(IPRA)
        CMZ = CZ - ZM(IPRA)
        A = AP(IPRA)
        B = BP(IPRA)
        C = CP(IPRA)
        ISGO = ISGP(IPRA) * IOUT
        ICROSS = 1
        Select Case KPR(IPRA)
            Case 1
                ' The ray must run against the normal: with n = (0,0,1) through the origin, C =
                ' (0,0,5) and V = (0,0,-1), VN is 1 and T is 5.
                VN = -(VX * A + VY * B + VZ * C) * ISGO
                If VN <= 0 Then
                    ICROSS = -1
                Else
                    T = (CMX * A + CMY * B + CMZ * C) / VN * ISGO
                    If T <= EPS2 Then ICROSS = -1
                End If
            ' Tries the x faces, then y, then z; on each axis only the face the ray meets first
            ' from outside (the far face from inside) is tested, and it counts if the crossing
            ' lies within the other two half-widths. ISBOX records which axis was hit, for NORMAL.
            Case 2
                If VX <> 0 Then
                    SGVX = ISGO * Math.Sign(VX)
                    If SGVX > 0 Then
                        T = (-CMX - A) / VX
                    Else
                        T = (-CMX + A) / VX
                    End If
                    If Math.Abs(VY * T + CMY) <= B Then
                        If Math.Abs(VZ * T + CMZ) <= C Then
                            If T > EPS2 Then
                                ISBOX = 1
                            Else
                                ICROSS = -1
                            End If
                            GoTo Out_of_CASE2
                        End If
                    End If
                End If
                If VY <> 0 Then
                    SGVY = ISGO * Math.Sign(VY)
                    If SGVY > 0 Then
                        T = (-CMY - B) / VY
                    Else
                        T = (-CMY + B) / VY
                    End If
                    If Math.Abs(VX * T + CMX) <= A Then
                        If Math.Abs(VZ * T + CMZ) <= C Then
                            If T > EPS2 Then
                                ISBOX = 2
                            Else
                                ICROSS = -1
                            End If
                            GoTo Out_of_CASE2
                        End If
                    End If
                End If
                If VZ = 0 Then
                    ICROSS = -1
                Else
                    SGVZ = ISGO * Math.Sign(VZ)
                    If SGVZ > 0 Then
                        T = (-CMZ - C) / VZ
                    Else
                        T = (-CMZ + C) / VZ
                    End If
                    If Math.Abs(VX * T + CMX) <= A Then
                        If Math.Abs(VY * T + CMY) <= B Then
                            If T > EPS2 Then
                                ISBOX = 3
                            Else
                                ICROSS = -1
                            End If
                            GoTo Out_of_CASE2
                        End If
                    End If
                    ICROSS = -1
                End If
            Case 3
                ' For a unit sphere at the origin with C = (0,0,5) and V = (0,0,-1): AC = 1, BC =
                ' -5, CC = 24, DC = 1, so T = (5 - 1)/1 = 4, the point z = 1.
                AC = VX * VX * A + VY * VY * B + VZ * VZ * C
                BC = CMX * VX * A + CMY * VY * B + CMZ * VZ * C
                CC = CMX * CMX * A + CMY * CMY * B + CMZ * CMZ * C - 1
                If IROTP(IPRA) <> 0 Then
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
                ' This solves AC·t² + 2BC·t + CC = 0. The minus root is taken when ISGO > 0 and
                ' the plus root otherwise.
                ' A ray along a left-out axis, as along a cylinder, gives AC = 0 and meets no wall.
                DC = BC * BC - AC * CC
                If DC < 0 Or AC = 0 Then
                    ICROSS = -1
                Else
                    If ISGO > 0 Then
                        T = (-BC - Math.Sqrt(DC)) / AC
                    Else
                        T = (-BC + Math.Sqrt(DC)) / AC
                    End If
                    If T <= EPS2 Then ICROSS = -1
                End If
            ' The same quadratic as case 3 without the -1, worked in Double; there is no -1 term
            ' to dominate, so rounding matters more near AC = 0.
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
                ACdbl = VXdbl * VXdbl * Adbl + VYdbl * VYdbl * Bdbl + _
                        VZdbl * VZdbl * C_dbl
                BCdbl = CMXdbl * VXdbl * Adbl + CMYdbl * VYdbl * Bdbl + _
                        CMZdbl * VZdbl * C_dbl
                CCdbl = CMXdbl * CMXdbl * Adbl + CMYdbl * CMYdbl * Bdbl + _
                        CMZdbl * CMZdbl * C_dbl
                If IROTP(IPRA) <> 0 Then
                    AXYdbl = AXYP(IPRA)
                    AYZdbl = AYZP(IPRA)
                    AZXdbl = AZXP(IPRA)
                    ACdbl = ACdbl + 2 * (VXdbl * VYdbl * AXYdbl + VYdbl * VZdbl * AYZdbl + VZdbl * VXdbl * AZXdbl)
                    BCdbl = BCdbl + (CMXdbl * VYdbl + CMYdbl * VXdbl) * AXYdbl + _
                             (CMYdbl * VZdbl + CMZdbl * VYdbl) * AYZdbl + _
                             (CMZdbl * VXdbl + CMXdbl * VZdbl) * AZXdbl
                    CCdbl = CCdbl + 2 * (CMXdbl * CMYdbl * AXYdbl + CMYdbl * CMZdbl * AYZdbl + _
                             CMZdbl * CMXdbl * AZXdbl)
                End If
                AC = ACdbl
                BC = BCdbl
                CC = CCdbl
                ' With no quadratic term the equation is linear: 2BC·t + CC = 0.
                If AC = 0 Then
                    If BC = 0 Then
                        ICROSS = -1
                    Else
                        T = -CC / (2 * BC)
                        If T <= EPS2 Then ICROSS = -1
                    End If
                Else
                    DCdbl = BCdbl * BCdbl - ACdbl * CCdbl
                    DC = DCdbl
                    If DC < 0 Then
                        ICROSS = -1
                    Else
                        If ISGO > 0 Then
                            T = (-BC - Math.Sqrt(DC)) / AC
                        Else
                            T = (-BC + Math.Sqrt(DC)) / AC
                        End If
                        If T <= EPS2 Then ICROSS = -1
                    End If
                End If
        End Select
Out_of_CASE2:
    End Sub
    ''' <summary>
    ''' Tests the point XIN, YIN, ZIN against primitive IPRB. INSD is positive inside and negative
    ''' outside, and the sign is flipped for ISGP = -1; callers reject only INSD &lt; 0, so a point
    ''' exactly on a surface counts as inside.
    ''' </summary>
    Public Sub INSIDE()
        CMX = XIN - XM(IPRB)
        CMY = YIN - YM(IPRB)
        CMZ = ZIN - ZM(IPRB)
        ISG = ISGP(IPRB)
        Select Case KPR(IPRB)
            Case 1
                ' The side the normal points away from is inside, and ISGP is not used because
                ' INITPR has already folded it into the normal.
                INSD = -Math.Sign(AP(IPRB) * CMX + BP(IPRB) * CMY + CP(IPRB) * CMZ)
                Exit Sub
            Case 2
                INSD = -ISG
                If System.Math.Abs(CMX) > AP(IPRB) Then Exit Sub
                If System.Math.Abs(CMY) > BP(IPRB) Then Exit Sub
                If System.Math.Abs(CMZ) > CP(IPRB) Then Exit Sub
                INSD = ISG
                Exit Sub
            Case 3
                ' The quadric value is negative inside: for a unit sphere, a point at distance 0.5
                ' gives 0.25 - 1 = -0.75, so INSD = 1.
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) + _
                        CMZ * CMZ * CP(IPRB) - 1
                If IROTP(IPRB) <> 0 Then
                    FINSD = FINSD + 2 * (CMX * CMY * AXYP(IPRB) + CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                End If
            Case 4
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) + _
                        CMZ * CMZ * CP(IPRB)
                If IROTP(IPRB) <> 0 Then
                    FINSD = FINSD + 2 * (CMX * CMY * AXYP(IPRB) + CMY * CMZ * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                    INSD = -Math.Sign(ISG * FINSD)
                    Exit Sub
                End If
            Case Else
                Exit Sub
        End Select
        INSD = -System.Math.Sign(ISG * FINSD)
    End Sub
    ''' <summary>
    ''' Moves to the hit point and shades it: ambient, then for each light diffuse light reduced by
    ''' SHADOW and a white highlight. Every term is scaled by ENERGY, and the weight SR used for the
    ''' highlight and later reflection is chosen here.
    ''' </summary>
    Public Sub RAYINT()
        CX = CX1
        CY = CY1
        CZ = CZ1
        NORMAL()
        ' The texture must be applied before IR, IG and IB are read below.
        If KTX(IPR) <> 0 Then TXTR()
        If KSF(IPR) = 1 Then
            SR = 0
        ElseIf KSF(IPR) = 2 Then
            SR = SREF(IPR)
        Else
            SRTR()
        End If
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
            ' COSTH is the cosine between the normal and the direction toward the light; a
            ' negative value means the surface faces away from it.
            COSTH = -(NX * LX + NY * LY + NZ * LZ)
            BRIGHT = 1.0#
            If COSTH < 0 Then
                BRIGHT = 0.0#
            Else
                SHADOW()
                If BRIGHT = 0.0# Then GoTo skip_diffuse
                BRE = LGT * BRIGHT * ENERGY
                DIFF = CDIFF(IPR) * COSTH * BRE
                RD = RD + DIFF * IRP
                GR = GR + DIFF * IGP
                BL = BL + DIFF * IBP
            End If
skip_diffuse:
            If SR = 0 Then Continue For
            ' BRIGHT = 0 also skips this step when COSTH < 0, which keeps a stale BRE from an
            ' earlier light out of HL.
            If ILGT(IPR) = 0 Or BRIGHT = 0 Then Continue For
            ' H is the half vector between the direction toward the light (-L) and the direction
            ' back toward the viewer (-V).
            HAX = -(LX + VX)
            HAY = -(LY + VY)
            HAZ = -(LZ + VZ)
            HAN = Math.Sqrt(HAX * HAX + HAY * HAY + HAZ * HAZ)
            HX = HAX / HAN
            HY = HAY / HAN
            HZ = HAZ / HAN
            COSBT = NX * HX + NY * HY + NZ * HZ
            If COSBT <= 0 Then Continue For
            ' SR = 0.5, COSBT = 0.9 and KPLGT = 10 give 0.5 × 0.349 ≈ 0.174, times BRE and ILGT,
            ' added equally to all three channels.
            HL = SR * Math.Pow(COSBT, KPLGT(IPR)) * BRE * ILGT(IPR)
            RD = RD + HL
            GR = GR + HL
            BL = BL + HL
        Next ILG
    End Sub
    ''' <summary>
    ''' Sets a unit normal at the hit point that faces the incoming ray: ISGO flips it for inverted
    ''' primitives and for rays inside a solid.
    ''' </summary>
    Public Sub NORMAL()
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
                ' A box face's normal is set along that face's axis, opposite to the ray's own
                ' component.
                Select Case ISBOX
                    Case 1
                        NX = -Math.Sign(VX)
                        NY = 0
                        NZ = 0
                    Case 2
                        NX = 0
                        NY = -Math.Sign(VY)
                        NZ = 0
                    Case 3
                        NX = 0
                        NY = 0
                        NZ = -Math.Sign(VZ)
                End Select
                Exit Sub
            Case 3, 4
                ' The gradient of the quadric is M·(point - centre), with the off-diagonal terms
                ' added when the primitive is rotated.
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
                NAN = Math.Sqrt(NAX * NAX + NAY * NAY + NAZ * NAZ)
                ' At a zero gradient, as at a cone's tip, the division is avoided and a zero
                ' normal is left.
                If NAN = 0 Then NAN = 1
                NN = 1 / NAN * ISGO
                NX = NAX * NN
                NY = NAY * NN
                NZ = NAZ * NN
            Case Else
                Exit Sub
        End Select
    End Sub
    ''' <summary>
    ''' Sets BRIGHT for the current light by tracing toward it from the hit point. An opaque hit
    ''' gives 0; each transparent group hit multiplies BRIGHT by CTRNSP. The ray direction and IOUT
    ''' are saved and restored around the test, because CROSSP reads them.
    ''' </summary>
    Public Sub SHADOW()
        VXT = VX
        VYT = VY
        VZT = VZ
        VX = -LX
        VY = -LY
        VZ = -LZ
        IOUTA = IOUT
        ' The shadow ray is treated as outside every solid.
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
                    ' Unlike CROSS, there is no distance limit, since the light is a direction
                    ' rather than a point, and the skip covers every shape type.
                    If IPRA = IPR And ISGP(IPRA) > 0 Then
                    Else
                        CROSSP()
                        If ICROSS >= 0 Then
                            TIN = T + EPS1
                            XIN = VX * TIN + CX
                            YIN = VY * TIN + CY
                            ZIN = VZ * TIN + CZ
                            For IANDB = 1 To IANDMX(IOR)
                                If IANDB <> IAND Then
                                    IPRB = MAND(IOR, IANDB)
                                    INSIDE()
                                    If INSD < 0 Then
                                        GoTo Out_of_IANDBLoop
                                    End If
                                End If
                            Next IANDB
                            If KSF(IPRA) <> 3 Then
                                BRIGHT = 0
                                GoTo Out_of_Shadow
                            Else
                                BRIGHT = CTRNSP(IPRA) * BRIGHT
                                ' Leaves only this group's member loop, so each group attenuates
                                ' BRIGHT at most once.
                                Exit For
                            End If
                        End If
                    End If
Out_of_IANDBLoop:
                Next IAND
            Next IORB
        Next IBV
Out_of_Shadow:
        VX = VXT
        VY = VYT
        VZ = VZT
        IOUT = IOUTA
    End Sub
    ''' <summary>
    ''' Recolours primitive IPR at the hit point by changing its stored IR, IG, IB entries, which
    ''' later shading and hits then read.
    ''' </summary>
    Public Sub TXTR()
        DTXTR = DTX(IPR)
        DTXTR2 = DTXTR * 2
        ITX = 1
        CMX = CX - XM(IPR)
        CMY = CY - YM(IPR)
        CMZ = CZ - ZM(IPR)
        Select Case KTX(IPR)
            Case 1
                ' Checkerboard in x and y: with DTXTR = 1, CMX = 1.5 gives 1.5 - 0 × 2 = 1.5 > 1
                ' and flips ITX, while CMY = 0.5 does not, so IG becomes 0.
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
            Case 2
                ' Stripes along y: Mod keeps the dividend's sign, so a result of 0 or less is
                ' raised by 6 to stay in 1 to 6. Bits 4, 2 and 1 then give green, red and blue, so
                ' 6 is yellow and 5 is cyan.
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
                ' TH is the angle about the z axis in 0 to 2π; atan covers only half the turn, so
                ' π is added when CMX < 0.
                If CMX <> 0 Then
                    TH = Math.Atan(CMY / CMX)
                Else
                    TH = Math.Sign(CMY) * 1.5708
                End If
                If CMX < 0 Then
                    TH = TH + 3.14159
                End If
                If TH < 0 Then
                    TH = TH + 6.28318
                End If
                ' Bands along z shift by eight bands per turn, giving a helical stripe; Abs is
                ' needed because Mod of a negative value is negative.
                If Math.Abs(Int(CMZ / DTXTR - 8 * TH / 6.28318) Mod 2) = 0 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Splits light at a transparent surface by the Fresnel equations. SR is the reflected share
    ''' and TR = 1 - SR the transmitted one; NCOSP is N·cos of the refracted angle, which RAYST
    ''' uses.
    ''' </summary>
    Public Sub SRTR()
        N = RFRIND(IPR)
        ' Leaving the solid inverts the index ratio.
        If IOUT = -1 Then
            N = 1 / N
        End If
        COST = -(VX * NX + VY * NY + VZ * NZ)
        NCP2 = N * N + COST * COST - 1
        ' A non-positive value means total internal reflection, so everything reflects; NCOSP is
        ' left unset, but TR = 0 makes RAYST return before reading it.
        If NCP2 <= 0 Then
            SR = 1
            TR = 0
        Else
            NCOSP = Math.Sqrt(NCP2)
            ' At normal incidence with N = 1.5: NCOSP = 1.5, SA = (-0.5/2.5)² = 0.04 and SB =
            ' (0.75/3.75)² = 0.04, so SR = 0.04.
            SA = Math.Pow((COST - NCOSP) / (COST + NCOSP), 2)
            N2COST = N * N * COST
            SB = Math.Pow((N2COST - NCOSP) / (N2COST + NCOSP), 2)
            SR = (SA + SB) / 2
            TR = 1 - SR
        End If
    End Sub
    ''' <summary>
    ''' Continues the reflected part of the ray in place and prepares the refracted part for PUSH.
    ''' Any part with energy below 0.1 is dropped.
    ''' </summary>
    Public Sub RAYST()
        ENGYA = ENERGY
        ' The incoming direction is saved because the reflection below overwrites V, while the
        ' refracted direction needs the original.
        VXA = VX
        VYA = VY
        VZA = VZ
        ENERGY = SR * ENGYA
        ' A weak reflection leaves IPULL at 1, so RT_main's loop pops or ends instead.
        If ENERGY < 0.1 Then
        Else
            COS2 = 2 * COST
            VX = VX + COS2 * NX
            VY = VY + COS2 * NY
            VZ = VZ + COS2 * NZ
            IPULL = 0
        End If
        IPUSH = 0
        ENGYP = TR * ENGYA
        If ENGYP < 0.1 Then Exit Sub
        ' The refracted direction P = (V + (COST - NCOSP)·N)/N; IOUTT flips the inside flag,
        ' because this ray crosses the surface.
        CPW = COST - NCOSP
        PX = (VXA + CPW * NX) / N
        PY = (VYA + CPW * NY) / N
        PZ = (VZA + CPW * NZ) / N
        IOUTT = -IOUT
        IPUSH = 1
    End Sub
    ''' <summary>
    ''' Saves the refracted ray at slot ISTACK, which RT_main increments beforehand, so slots start
    ''' at 1.
    ''' </summary>
    Public Sub PUSH()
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
    ''' Restores the ray at slot ISTACK, including the primitive it left and the inside flag;
    ''' RT_main decrements ISTACK afterwards.
    ''' </summary>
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
    ''' <summary>
    ''' Draws one sample at column IX and row IYSMX - IY, so image row 0 ends up at the bottom.
    ''' </summary>
    Public Sub OUTP(ByVal e As PaintEventArgs)
        g = e.Graphics
        Dim ColorW As Color
        Dim IXS As Single
        Dim IYS As Single
        IXS = IX
        IYS = IYSMX - IY
        ColorW = Color.FromArgb(255, RD, GR, BL)
        Using LinePen As New Pen(ColorW, 1)
            ' The 0.1-long segment marks only the pixel at the sample's own position.
            g.DrawLine(LinePen, IXS, IYS, CSng(IXS + 0.1), CSng(IYS + 0.1))
        End Using
    End Sub
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
    End Sub
End Class
