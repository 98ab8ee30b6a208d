''' <summary>
''' Ray-traces a scene read from a text file into PictureBox1, after a gradient title screen on the
''' first paint. Every render starts in the Paint handler. RT_main calls DATAIN to read the file and
''' INITPR to prepare the primitives and the camera, then traces a grid of IXMX1*2 by IYMX1*2 rays
''' and draws each one at its own screen point through OUTP. For each ray, CROSS finds the nearest
''' hit over OR-sets of AND-sets of planes, boxes and quadrics. RAYINT then adds ambient, diffuse
''' and highlight light, using SHADOW toward each lamp; reflected rays continue in place and
''' refracted ones wait on a stack through PUSH and PULL. Scene data and scratch values all live in
''' form-level fields shared by every routine, so each routine relies on what the one before it
''' left, and ProcessingSw keeps a second render from starting during one.
''' </summary>
Public Class RayTracing5

    '                                                         Declaration Group
    Dim g As Graphics
    ''' <summary>
    ''' Number of the scene last rendered, taken from the first two characters of the list box text.
    ''' It is 0 until the title screen is drawn and 1 right after it.
    ''' </summary>
    Dim Status As Integer
    ''' <summary>
    ''' Previous Status. While it is still 0, the first scene render is forced even if its number
    ''' equals Status.
    ''' </summary>
    Dim oldStatus As Integer
    Dim NewStatus As Integer
    ''' <summary>
    ''' 1 while a render runs. Paint and the click handlers return at once while it is set.
    ''' </summary>
    Dim ProcessingSw As Integer
    ''' <summary>
    ''' Set to 1 by Button1 to re-render the current scene without the changed-selection check.
    ''' Paint clears it afterwards.
    ''' </summary>
    Dim ReviewSw As Integer
    Dim RotRight As String
    Dim ShiftUp As String
    Dim RotTh As Single
    Dim ShiftDz As Single
    Dim D_org As Single
    '
    'LIGHT DATA
    Dim ILGMX As Integer = 40
    ''' <summary>
    ''' Light tables indexed from 1 to NLG, with slot 0 unused. LGX..LGZ hold the negated file
    ''' direction, LGA the intensity, and LXA..LZA the unit-length copy that INITPR makes.
    ''' </summary>
    Dim LGX(ILGMX) As Single
    Dim LGY(ILGMX) As Single
    Dim LGZ(ILGMX) As Single
    Dim LGA(ILGMX) As Single
    Dim LXA(ILGMX) As Single
    Dim LYA(ILGMX) As Single
    Dim LZA(ILGMX) As Single
    '
    'OBJECT DATA : 
    Dim IPMD As Integer = 80
    ''' <summary>
    ''' Per-primitive tables indexed from 1 to IPRMX. KPR is the kind: 1 plane, 2 box, 3 quadric, 4
    ''' double quadric, and above 20 a rotated one until INITPR strips the 20. KSF is the surface
    ''' mode: 1 ends the ray, 2 reflects with weight SREF, 3 splits into reflected and refracted
    ''' rays.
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
    ''' <summary>
    ''' Sign of a primitive. A negative value swaps which side counts as inside and which surface a
    ''' ray takes.
    ''' </summary>
    Dim ISGP(IPMD) As Integer
    Dim IROTP(IPMD) As Integer
    Dim AP(IPMD) As Single
    Dim BP(IPMD) As Single
    Dim CP(IPMD) As Single
    Dim DGX(IPMD) As Single
    Dim DGY(IPMD) As Single
    Dim DGZ(IPMD) As Single
    ''' <summary>
    ''' Off-diagonal quadric coefficients, filled by INITR only for rotated primitives.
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
    '
    'AND-SET & OR-SET DATA:
    Dim IOMD As Integer = IPMD
    Dim IAMD As Integer = 40
    Dim IBMD As Integer = 40
    Dim IOBMD As Integer = IPMD
    ''' <summary>
    ''' AND-sets: MAND(IOR, 1..IANDMX(IOR)) lists primitives whose common inside forms one solid. A
    ''' hit on one member counts only where the point is inside all the others.
    ''' </summary>
    Dim MAND(IOMD, IAMD) As Integer
    Dim IANDMX(IOMD) As Integer
    ''' <summary>
    ''' OR-sets: MBV(IBV) is a bounding primitive, 99 or more meaning none, and MOR(IBV,
    ''' 1..IORBMX(IBV)) lists the AND-sets it groups.
    ''' </summary>
    Dim MBV(IBMD) As Integer
    Dim MOR(IBMD, IOBMD) As Integer
    Dim IORBMX(IBMD) As Integer
    '
    'DISPLAY DATA:
    Dim IXMX As Integer = 640
    Dim ILVLMX As Integer = 40
    Dim IRED(IXMX) As Integer
    Dim IGRN(IXMX) As Integer
    Dim IBLU(IXMX) As Integer
    '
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
    '
    '  SCREEN DATA
    Dim RX As Single
    Dim RY As Single
    Dim RZ As Single
    ''' <summary>
    ''' View vector from the file, pointing from the look-at point (RX, RY, RZ) toward the eye.
    ''' INITPR turns it by the rotation and tilts it by the shift.
    ''' </summary>
    Dim VPNAX As Single
    Dim VPNAY As Single
    Dim VPNAZ As Single
    Dim D As Single
    ''' <summary>
    ''' Screen width in scene units. Pixels per unit FX = IXMX / WDU, and the hit tolerances EPS1
    ''' and EPS2 scale with it.
    ''' </summary>
    Dim WDU As Single
    Dim IXMX1 As Integer
    Dim IYMX1 As Integer
    Dim IYSMX As Integer
    Dim ILG As Integer
    Dim NLG As Integer
    Dim LGTSX As Single
    Dim LGTSY As Single
    Dim LGTSZ As Single
    Dim LGT As Single
    Dim ILVL As Integer
    Dim KPRP As Integer
    Dim IPR As Integer
    Dim IPRMX As Integer
    Dim IOR As Integer
    Dim IORMX As Integer
    Dim MB As Integer
    Dim MA As Integer
    Dim IAND As Integer
    Dim IBV As Integer
    Dim IBVMX As Integer
    Dim IORB As Integer
    Dim IX As Integer
    Dim IY As Integer
    Dim IYMX As Integer
    Dim IXMX2 As Integer
    Dim IYMX2 As Integer
    ''' <summary>
    ''' 1 while the ray travels outside the primitive it last crossed, -1 inside it. Times ISGP it
    ''' gives ISGO, which picks the surface side to use.
    ''' </summary>
    Dim IOUT As Integer
    Dim ISTACK As Integer
    ''' <summary>
    ''' 0 while a ray is ready to trace in place. The trace loop sets it to 1 after each step, so
    ''' the next step pops the stack unless a reflection clears it again.
    ''' </summary>
    Dim IPULL As Integer
    Dim IPUSH As Integer
    Dim YS As Single
    Dim YMXH As Single
    Dim VNY2 As Single
    Dim DD As Single
    Dim VBX As Single
    Dim VBY As Single
    Dim VBZ As Single
    Dim DDNX As Single
    Dim DDNY As Single
    Dim DDNZ As Single
    Dim VLX As Single
    Dim VLY As Single
    Dim VLZ As Single
    Dim XS As Single
    Dim XMXH As Single
    ''' <summary>
    ''' Current ray origin. CXI..CZI is the eye, and CX1..CZ1 the nearest hit found by CROSS.
    ''' </summary>
    Dim CX As Single
    Dim CY As Single
    Dim CZ As Single
    Dim CXI As Single
    Dim CYI As Single
    Dim CZI As Single
    Dim VAN As Single
    Dim VAX As Single
    Dim VAY As Single
    Dim VAZ As Single
    Dim ULX As Single
    Dim ULY As Single
    Dim ULZ As Single
    ''' <summary>
    ''' Unit direction of the current ray.
    ''' </summary>
    Dim VX As Single
    Dim VY As Single
    Dim VZ As Single
    ''' <summary>
    ''' Unit normal at the hit, turned toward the side the ray came from.
    ''' </summary>
    Dim NX As Single
    Dim NY As Single
    Dim NZ As Single
    ''' <summary>
    ''' Weight of the current ray; the primary ray starts at 1, and each bounce scales it down.
    ''' </summary>
    Dim ENERGY As Single
    Dim RD As Single
    Dim GR As Single
    Dim BL As Single
    Dim COST As Single
    Dim COS2 As Single
    '
    Dim RASIO As Single
    Dim ENERGYADD As Single
    Dim N_PL As Single
    Dim A As Single   ' Variable "A" name use ONLY Dim A as Single 
    Dim B As Single   ' Variable "B" name use ONLY Dim B as Single 
    Dim C As Single   ' Variable "C" name use ONLY Dim C as Single 
    '
    Dim EZ As Single
    Dim VPNN As Single
    Dim VPNX As Single
    Dim VPNY As Single
    Dim VPNZ As Single
    Dim FX As Single
    Dim LAX As Single
    Dim LAY As Single
    Dim LAZ As Single
    Dim LAN As Single
    ''' <summary>
    ''' EPS1 pushes each hit point just past the surface, and EPS2 rejects hits this close to the
    ''' origin, so a ray does not meet again the surface it starts on.
    ''' </summary>
    Dim EPS1 As Single
    Dim EPS2 As Single
    '
    Dim DGR As Single
    Dim THX As Single
    Dim THY As Single
    Dim THZ As Single
    '
    Dim CSX As Single
    Dim CSY As Single
    Dim CSZ As Single
    Dim SNX As Single
    Dim SNY As Single
    Dim SNZ As Single
    Dim UAX As Single
    Dim UAY As Single
    Dim UAZ As Single
    Dim NAX As Single
    Dim NAY As Single
    Dim NAZ As Single
    '
    Dim TMN As Single
    Dim T As Single
    Dim TIN As Single
    Dim XIN As Single
    Dim YIN As Single
    Dim ZIN As Single
    Dim CX1 As Single
    Dim CY1 As Single
    Dim CZ1 As Single
    Dim IPRA As Integer
    Dim IPRB As Integer
    Dim IPRX As Integer
    Dim IANDB As Integer
    Dim INSD As Integer
    ''' <summary>
    ''' Box face axis hit (1 x, 2 y, 3 z), set by CROSSP. CROSS keeps the nearest hit's value in
    ''' ISBOXX because later CROSSP calls overwrite ISBOX.
    ''' </summary>
    Dim ISBOX As Integer
    Dim ISBOXX As Integer
    Dim ICROSS As Integer
    '
    Dim ISGO As Integer
    Dim VN As Single
    Dim CMX As Single
    Dim CMY As Single
    Dim CMZ As Single
    Dim AC As Single
    Dim BC As Single
    Dim CC As Single
    Dim DC As Single
    Dim SGVX As Single
    Dim SGVY As Single
    Dim SGVZ As Single
    '
    Dim VXdbl As Double
    Dim VYdbl As Double
    Dim VZdbl As Double
    Dim CMXdbl As Double
    Dim CMYdbl As Double
    Dim CMZdbl As Double
    Dim Adbl As Double
    Dim Bdbl As Double
    Dim C_dbl As Double
    Dim ACdbl As Double
    Dim BCdbl As Double
    Dim CCdbl As Double
    Dim DCdbl As Double
    Dim AXYdbl As Double
    Dim AYZdbl As Double
    Dim AZXdbl As Double
    '
    Dim FINSD As Single
    Dim AMB As Single
    Dim LX As Single
    Dim LY As Single
    Dim LZ As Single
    Dim SR As Single
    Dim COSTH As Single
    Dim BRIGHT As Single
    Dim BRE As Single
    Dim DIFF As Single
    Dim HAX As Single
    Dim HAY As Single
    Dim HAZ As Single
    Dim HAN As Single
    Dim HX As Single
    Dim HY As Single
    Dim HZ As Single
    Dim COSBT As Single
    Dim HL As Single
    Dim ISG As Integer
    Dim IRP As Integer
    Dim IGP As Integer
    Dim IBP As Integer
    Dim AXY As Single
    Dim AYZ As Single
    Dim AZX As Single
    Dim NAN As Single
    Dim NN As Single
    '
    Dim VXT As Single
    Dim VYT As Single
    Dim VZT As Single
    '
    Dim DTXTR As Single
    Dim DTXTR2 As Single
    Dim TH As Single
    Dim N As Single
    Dim NCP2 As Single
    Dim NCOSP As Single
    Dim SA As Single
    Dim SB As Single
    Dim TR As Single
    Dim N2COST As Single
    Dim IOUTA As Integer
    Dim ITX As Integer
    '
    Dim JCOLR As Integer
    '
    Dim ENGYA As Single
    Dim ENGYP As Single
    Dim CPW As Single
    Dim PX As Single
    Dim PY As Single
    Dim PZ As Single
    Dim VXA As Single
    Dim VYA As Single
    Dim VZA As Single
    Dim IOUTT As Integer

    ''' <summary>
    ''' Status 0 makes the next paint draw the title screen.
    ''' </summary>
    Private Sub RayTracing5_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Status = 0
        ProcessingSw = 0
        PictureBox1.Refresh()

    End Sub
    Public Sub PictureBox1_Paint(ByVal sender As Object, _
            ByVal e As PaintEventArgs) Handles PictureBox1.Paint

        ' RT_title draws on this field, so it must be set before that call. The Graphics is only
        ' valid during this Paint event.
        g = e.Graphics

        ' The first paint only draws the title and moves to Status 1, without rendering a scene.
        Select Case Status
            Case 0
                Using RingPen As New Pen(System.Drawing.Color.Red, 20)
                    g.DrawEllipse(RingPen, 120, 40, _
                                400, 400)
                End Using
                TextBox1.Text = "タイトル画面作成中．．．"
                TextBox1.Refresh()
                RT_title()
                Using TitleFont As New Font("ＭＳゴシック", 24), BigFont As New Font("ＭＳゴシック", 40)
                    g.DrawString("３次元グラフィックス：", _
                        TitleFont, Brushes.AntiqueWhite, _
                        New System.Drawing.PointF(40.0F, 20.0F))
                    g.DrawString("ＲａｙＴｒａｃｉｎｇ", _
                        BigFont, Brushes.AntiqueWhite, _
                        New System.Drawing.PointF(60.0F, 60.0F))
                End Using
                TextBox1.Text = "タイトル画面完了"
                TextBox1.Refresh()
                ' oldStatus becomes 0 here, which forces the first chosen scene to render even
                ' when its number is 1.
                oldStatus = Status
                Status = 1
                Exit Sub

            Case Else
        End Select
        ' Repaints that arrive while a render is under way are ignored.
        If ProcessingSw = 1 Then Exit Sub
        ProcessingSw = 1
        ' ReviewSw 1 re-renders the current file, for example after a new rotation or shift.
        ' ReviewSw 0 renders only when the selection changed.
        Select Case ReviewSw
            Case 1
                Try
                    RT_main(e)
                Finally
                    ' A render that throws, as on a bad scene file, still clears the flag.
                    ProcessingSw = 0
                End Try
                ReviewSw = 0
            Case 0
                Dim COMBOSTR As String
                Dim LENNO As Integer

                ' With nothing selected, the first scene is used. The number is the text before
                ' the comma: for " 1, PLANTER.txt" the length is 15, Remove(2, 13) keeps " 1", and
                ' Val gives 1.
                COMBOSTR = ListBox1.Text
                If Len(COMBOSTR) = 0 Then COMBOSTR = " 1, PLANTER.txt"
                LENNO = Len(COMBOSTR) - 2
                NewStatus = Val(COMBOSTR.Remove(2, LENNO))
                ' A selection equal to the last rendered scene is refused, except while oldStatus
                ' is still 0 after the title screen.
                If NewStatus <> Status Or oldStatus = 0 Then
                    Try
                        RT_main(e)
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
            Case Else
        End Select
    End Sub
    ''' <summary>
    ''' Fills a 640 by 480 area with a gradient, one 1-pixel line per pixel, on the Graphics stored
    ''' in g by Paint. TextBox2 shows the row in progress.
    ''' </summary>
    Public Sub RT_title()

        Dim IA As Integer
        Dim IG As Integer
        Dim IB As Integer
        Dim X1 As Single
        Dim X2 As Single
        '
        Dim IY As Integer
        Dim IX As Integer
        Dim IR As Integer
        Dim Y2 As Single
        '
        Dim COL As Color
        '
        For IY = 0 To 479
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            ' Red falls from 240 on the top row toward 0 on the bottom row.
            IR = 240 - IY / 2
            Y2 = IY
            For IX = 0 To 639
                X1 = IX
                X2 = X1 + 1
                IA = IX / 4 + 64
                IB = 220 - IX / 4
                IG = (IX * 12 + IY * 16) / 64
                ' Color.FromArgb takes alpha first: IA sets the alpha (64..224) and IR the red.
                ' All four stay within 0..255: IG peaks at 240 and IB bottoms out at 60.
                COL = Color.FromArgb(IA, IR, IG, IB)
                Using LinePen As New System.Drawing.Pen(COL, 1)
                    g.DrawLine(LinePen, X1, Y2, X2, Y2)
                End Using
            Next IX
        Next IY
    End Sub
    ''' <summary>
    ''' Repaints PictureBox1 to start a render, unless one is running.
    ''' </summary>
    Private Sub JobStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If ProcessingSw = 1 Then Exit Sub
        PictureBox1.Refresh()
    End Sub
    ''' <summary>
    ''' End stops the whole application at once.
    ''' </summary>
    Private Sub JobEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JobEnd.Click
        End
    End Sub
    ''' <summary>
    ''' Resets the rotation and shift boxes to 0, so a newly chosen scene starts from the view in
    ''' its file, then repaints to render it.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, _
    ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        If ProcessingSw = 1 Then Exit Sub
        TextBox3.Text = "0"
        TextBox3.Refresh()
        TextBox4.Text = "0"
        TextBox4.Refresh()
        PictureBox1.Refresh()
    End Sub
    ''' <summary>
    ''' Re-renders the current scene, for example to apply new values in TextBox3 and TextBox4.
    ''' ReviewSw makes Paint skip the changed-selection check.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ProcessingSw = 1 Then Exit Sub
        ReviewSw = 1
        PictureBox1.Refresh()
    End Sub

    ''' <summary>
    ''' Renders one whole scene and draws every sample straight away with the Graphics of this paint
    ''' event. DATAIN must run before INITPR, because INITPR rewrites in place the values DATAIN
    ''' reads.
    ''' </summary>
    Public Sub RT_main(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Bottom screen row. OUTP draws row IY at IYSMX - IY, so the first traced row lands at the
        ' bottom.
        IYSMX = 479
        Try
            DATAIN()
        Finally
            ' This closes the scene file also when its reading fails.
            FileClose()
        End Try

        '    at StartMain                                               
        INITPR()
        ' Samples run at half-pixel steps. With IXMX1 = 320, IXMX = 319 and XMXH = 159.5, so IX
        ' from 0 to 639 gives XS from -159.5 to 160 in steps of 0.5, and each sample gets its own
        ' screen column.
        IXMX2 = IXMX1 * 2 - 1
        IYMX2 = IYMX1 * 2 - 1
        For IY = 0 To IYMX2
            TextBox2.Text = Str(IY)
            TextBox2.Refresh()
            YS = IY * 0.5 - YMXH
            '             
            VNY2 = DD * DD + YS * YS
            VBX = -DDNX + YS * VLX
            VBY = -DDNY + YS * VLY
            VBZ = -DDNZ + YS * VLZ
            '             START OF X LOOP **********************************************
            For IX = 0 To IXMX2
                XS = IX * 0.5 - XMXH
                'Set initial values for ray x,y,z origin=CXI, CYI, CZI
                CX = CXI
                CY = CYI
                CZ = CZI
                'Normalize ray vector
                VAN = Math.Sqrt(VNY2 + (XS * XS))
                VAX = VBX + XS * ULX
                VAY = VBY + XS * ULY
                ' U is horizontal and ULZ is never set, so VAZ takes no XS term.
                VAZ = VBZ
                VX = VAX / VAN
                VY = VAY / VAN
                VZ = VAZ / VAN
                'Begin ray tracing
                ENERGY = 1
                'Repeat until energy level < 0.01 and stack = 0
                'Set all primary rgb to zeros
                RD = 0
                GR = 0
                BL = 0
                ' IPR = -1 matches no primitive, so CROSS skips none for the primary ray. IOUT = 1
                ' starts it outside all objects.
                IPR = -1
                IOUT = 1
                ILVL = 0
                ISTACK = 0
                'PRISET
                IPULL = 0
                ' Each pass traces the current ray, or first pops a pending refracted ray when
                ' IPULL is 1. RD, GR and BL keep growing over all the rays of the sample.
                Do While ISTACK <> 0 Or IPULL = 0
                    'Add secondary and tertiary ray components if present
                    If IPULL = 1 Then
                        Call PULL()
                        ISTACK = ISTACK - 1
                    End If
                    IPULL = 1
                    '  Make call to subroutine CROSS to check ray object cross
                    CROSS()
                    ' A miss ends this ray; the loop then pops the stack or stops.
                    If ICROSS < 0 Then Continue Do
                    '             Record ray/object intersection data
                    RAYINT()
                    If ILVL = ILVLMX Then
                        '             Add next level ray components only if below ILVLMX
                    Else
                        ILVL = ILVL + 1
                        '
                        If KSF(IPR) = 1 Then
                            ENERGY = 0
                            '
                        ElseIf KSF(IPR) <> 3 Then
                            ENERGY = SREF(IPR) * ENERGY
                            If ENERGY < 0.01 Then Continue Do
                            ' Mirror direction V + 2·cos·N with cos = -V·N. For example, V = (0,
                            ' 0, -1) on N = (0, 0, 1) gives cos 1 and V = (0, 0, 1).
                            COST = -(VX * NX + VY * NY + VZ * NZ)
                            COS2 = 2 * COST
                            VX = VX + COS2 * NX
                            VY = VY + COS2 * NY
                            VZ = VZ + COS2 * NZ
                            IPULL = 0
                            '        (ref reflected ray components)
                        Else
                            '  Record transmitted ray (refracted) data if KSF=3
                            RAYST()
                            If IPUSH = 1 Then
                                ' ISTACK is raised before PUSH, so slot 0 is never written. PULL
                                ' reads the top slot and the loop then lowers ISTACK.
                                ISTACK = ISTACK + 1
                                PUSH()
                            End If
                        End If
                        ' Stack only secondary
                    End If ' And tertiary ray data
                Loop
                'PRWRITE
                If RD > 255 Then RD = 255
                If GR > 255 Then GR = 255
                If BL > 255 Then BL = 255
                IRED(IX) = RD
                IGRN(IX) = GR
                IBLU(IX) = BL
                Call OUTP(e)

                '             End of x loop
            Next IX
            '          End of y loop
        Next IY
        TextBox1.Text = ListBox1.Text + "演算・表示完了"
        TextBox1.Refresh()

    End Sub
    ''' <summary>
    ''' Reads the scene file named in the list box selection, in a fixed order: camera and screen,
    ''' lights, depth limit, primitives, AND-sets, OR-sets. Each list ends with -1, and arrays fill
    ''' from index 1.
    ''' </summary>
    Public Sub DATAIN()

        Dim FILENO As Integer
        Dim COMBOSTR As String
        Dim RAYNAME As String
        Dim LENNO As Integer
        '
        FILENO = FreeFile()
        COMBOSTR = ListBox1.Text
        If Len(COMBOSTR) = 0 Then COMBOSTR = " 1, PLANTER.txt"
        LENNO = Len(COMBOSTR) - 2
        NewStatus = Val(COMBOSTR.Remove(2, LENNO))
        TextBox1.Text = COMBOSTR + "入力、演算中"
        TextBox1.Refresh()
        ' Dropping the first four characters removes the number and comma, so " 1, PLANTER.txt"
        ' becomes "PLANTER.txt", opened relative to the current directory.
        RAYNAME = COMBOSTR.Remove(0, 4)
        FileOpen(FILENO, RAYNAME, OpenMode.Input)
        '  BASIC DATA
        Input(FILENO, RX)
        Input(FILENO, RY)
        Input(FILENO, RZ)
        Input(FILENO, VPNAX)
        Input(FILENO, VPNAY)
        Input(FILENO, VPNAZ)
        Input(FILENO, D)
        Input(FILENO, WDU)
        Input(FILENO, IXMX1)
        Input(FILENO, IYMX1)
        'NLG Loop *****************************************************************************
        Input(FILENO, NLG)
        For ILG = 1 To NLG
            Input(FILENO, LGTSX)
            Input(FILENO, LGTSY)
            Input(FILENO, LGTSZ)
            Input(FILENO, LGT)
            ' The file direction is stored negated; INITPR later normalizes it into LXA..LZA.
            LGX(ILG) = -LGTSX
            LGY(ILG) = -LGTSY
            LGZ(ILG) = -LGTSZ
            LGA(ILG) = LGT
        Next ILG
        ' The maximum ray depth comes from the file and replaces the initial 40.
        Input(FILENO, ILVLMX)
        '  end of ilg loop
        '  OBJECT PRIMITIVE 
        Input(FILENO, KPRP)
        IPR = 0
        ' Primitive records continue until a kind of -1. Each record is its kind followed by 20
        ' values, plus three rotation angles in degrees when the kind is above 20.
        Do While KPRP <> -1
            IPR = IPR + 1
            KPR(IPR) = KPRP
            Input(FILENO, KSF(IPR))
            Input(FILENO, CAMB(IPR))
            Input(FILENO, CDIFF(IPR))
            Input(FILENO, SREF(IPR))
            Input(FILENO, ILGT(IPR))
            Input(FILENO, KPLGT(IPR))
            Input(FILENO, RFRIND(IPR))
            Input(FILENO, CTRNSP(IPR))
            Input(FILENO, KTX(IPR))
            Input(FILENO, DTX(IPR))
            Input(FILENO, ISGP(IPR))
            Input(FILENO, AP(IPR))
            Input(FILENO, BP(IPR))
            Input(FILENO, CP(IPR))
            Input(FILENO, XM(IPR))
            Input(FILENO, YM(IPR))
            Input(FILENO, ZM(IPR))
            Input(FILENO, IR(IPR))
            Input(FILENO, IG(IPR))
            Input(FILENO, IB(IPR))
            If KPRP > 20 Then
                'IROT
                Input(FILENO, DGX(IPR))
                Input(FILENO, DGY(IPR))
                Input(FILENO, DGZ(IPR))
            End If
            Input(FILENO, KPRP)
        Loop
        ' end of CALL RDPRIM

        IPRMX = IPR
        ' AND-SET: objects (>0, -1) -> (MAND(IOR, IAND), IANDMX(IOR))
        Input(FILENO, MB)
        IOR = 0
        Do While MB <> -1
            IOR = IOR + 1
            MA = MB
            IAND = 0
            Do While MA <> -1
                IAND = IAND + 1
                MAND(IOR, IAND) = MA
                Input(FILENO, MA)
            Loop
            IANDMX(IOR) = IAND
            Input(FILENO, MB)
        Loop
        IORMX = IOR
        ' OR-SET: MBV(IBV), AND-sets (-1) -> (MOR(IBV, IORB), IORBMX(IBV))
        Input(FILENO, MB)
        IBV = 0
        Do While MB <> -1
            IBV = IBV + 1
            MBV(IBV) = MB
            Input(FILENO, MA)
            IORB = 0
            Do While MA <> -1
                IORB = IORB + 1
                MOR(IBV, IORB) = MA
                Input(FILENO, MA)
            Loop
            IORBMX(IBV) = IORB
            Input(FILENO, MB)
        Loop
        IBVMX = IBV
        FileClose(FILENO)
    End Sub

    ''' <summary>
    ''' Turns the raw file data into the form CROSSP, INSIDE and NORMAL expect, then builds the
    ''' camera frame and screen scale. It rewrites AP, BP, CP, KPR and the view vector in place, so
    ''' it needs fresh data from DATAIN on each render.
    ''' </summary>
    Public Sub INITPR()

        '   IROTP(IPR)=1 if IROT=1 or 0 if IROT=0
        Dim RotRad As Double
        Dim RotCos As Double
        Dim RotSin As Double

        For IPR = 1 To IPRMX
            KPRP = KPR(IPR)
            ' A kind above 20 marks a rotated primitive; stripping the 20 leaves the base kind for
            ' the Select below.
            If KPRP > 20 Then
                IROTP(IPR) = 1
                KPR(IPR) = KPRP - 20
            Else
                IROTP(IPR) = 0
            End If
            Select Case KPR(IPR)
                Case 1
                    'PLANE
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Plane coefficients become a unit normal, and a negative ISGP is folded into
                    ' the normal and reset to 1. For example, (0, 0, 2) becomes (0, 0, 1), or (0,
                    ' 0, -1) when ISGP was negative.
                    N_PL = 1 / Math.Sqrt(A * A + B * B + C * C)
                    If ISGP(IPR) < 0 Then
                        ISGP(IPR) = 1
                        N_PL = -N_PL
                    End If
                    AP(IPR) = A * N_PL
                    BP(IPR) = B * N_PL
                    CP(IPR) = C * N_PL
                Case 3
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Semi-axis lengths become signed inverse squares, so the surface is A·x² +
                    ' B·y² + C·z² = 1. For example, a = 2 gives 0.25 and a = -2 gives -0.25, while
                    ' 0 leaves the axis out, as for a cylinder.
                    If A <> 0 Then AP(IPR) = Math.Sign(A) / (A * A)
                    If B <> 0 Then BP(IPR) = Math.Sign(B) / (B * B)
                    If C <> 0 Then CP(IPR) = Math.Sign(C) / (C * C)
                    ' INITR works on the field IPR, the loop variable here, so it rotates this
                    ' primitive.
                    If IROTP(IPR) = 1 Then INITR()
                Case 4
                    A = AP(IPR)
                    B = BP(IPR)
                    C = CP(IPR)
                    ' Same conversion, but a double quadric has no constant term: A·x² + B·y² +
                    ' C·z² = 0. For example, A and B positive with C negative give a double cone.
                    If A <> 0 Then AP(IPR) = Math.Sign(A) / (A * A)
                    If B <> 0 Then BP(IPR) = Math.Sign(B) / (B * B)
                    If C <> 0 Then CP(IPR) = Math.Sign(C) / (C * C)
                    If IROTP(IPR) = 1 Then INITR()
            End Select
        Next IPR
        '
        RotRight = TextBox3.Text
        ShiftUp = TextBox4.Text
        '視点の回転
        RotTh = Val(RotRight)
        If Math.Abs(RotTh) > 180.0 Then RotTh = 180.0 * Math.Sign(RotTh)
        RotRad = RotTh / 180.0 * Math.PI
        RotCos = Math.Cos(RotRad)
        RotSin = Math.Sin(RotRad)
        VPNX = VPNAX * RotCos - VPNAY * RotSin
        VPNY = VPNAX * RotSin + VPNAY * RotCos
        VPNAX = VPNX
        VPNAY = VPNY
        '視点の移動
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
        VPNZ = (VPNZ + ShiftDz) / VPNN
        ' A view straight along z has no horizontal direction, so a fixed frame is used. Otherwise
        ' U is horizontal and perpendicular to the view, and V completes the frame with vertical
        ' part EZ.
        If VPNX = 0 And VPNY = 0 Then
            ULX = Math.Sign(VPNZ)
            ULY = 0
            VLX = 0
            VLY = 1
            VLZ = 0
        Else
            EZ = Math.Sqrt(VPNX * VPNX + VPNY * VPNY)
            ULX = -VPNY / EZ
            ULY = VPNX / EZ
            VLX = -VPNZ * ULY
            VLY = VPNZ * ULX
            VLZ = EZ
        End If
        '
        IXMX = IXMX1 - 1
        IYMX = IYMX1 - 1
        ' FX is pixels per scene unit and DD the eye distance in pixels. For example, IXMX = 319
        ' with WDU = 10 gives FX = 31.9, so D = 20 gives DD = 638.
        FX = IXMX / WDU
        DD = D * FX
        ' The eye sits D along the view vector from (RX, RY, RZ), and primary rays point back
        ' along -N from it.
        CXI = RX + D * VPNX
        CYI = RY + D * VPNY
        CZI = RZ + D * VPNZ
        DDNX = DD * VPNX
        DDNY = DD * VPNY
        DDNZ = DD * VPNZ
        XMXH = IXMX / 2
        YMXH = IYMX / 2
        ' Lamps are directional, so only their unit directions are needed.
        For ILG = 1 To NLG
            LAX = LGX(ILG)
            LAY = LGY(ILG)
            LAZ = LGZ(ILG)
            LAN = Math.Sqrt(LAX * LAX + LAY * LAY + LAZ * LAZ)
            LXA(ILG) = LAX / LAN
            LYA(ILG) = LAY / LAN
            LZA(ILG) = LAZ / LAN
        Next ILG
        EPS1 = WDU * 0.00001
        EPS2 = WDU * 0.00002
        '

    End Sub
    ''' <summary>
    ''' Rotates the quadric of primitive IPR by DGX, DGY and DGZ in degrees. The rows U, V and N of
    ''' the rotation come from the three angles, and the diagonal A, B, C become a full symmetric
    ''' matrix: AP, BP, CP on the diagonal and AXYP, AYZP, AZXP off it. With all angles 0 the rows
    ''' are the unit axes and the cross terms are 0.
    ''' </summary>
    Public Sub INITR()

        ' Degrees to radians, pi/180.
        DGR = 0.0174533F
        THX = DGX(IPR) * DGR
        THY = DGY(IPR) * DGR
        THZ = DGZ(IPR) * DGR
        CSX = Math.Cos(THX)
        CSY = Math.Cos(THY)
        CSZ = Math.Cos(THZ)
        SNX = Math.Sin(THX)
        SNY = Math.Sin(THY)
        SNZ = Math.Sin(THZ)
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
        AP(IPR) = UAX * UAX * A + VAX * VAX * B _
            + NAX * NAX * C
        BP(IPR) = UAY * UAY * A + VAY * VAY * B _
            + NAY * NAY * C
        CP(IPR) = UAZ * UAZ * A + VAZ * VAZ * B _
            + NAZ * NAZ * C
        AXYP(IPR) = UAX * UAY * A + VAX * VAY * B _
            + NAX * NAY * C
        AYZP(IPR) = UAY * UAZ * A + VAY * VAZ * B _
            + NAY * NAZ * C
        AZXP(IPR) = UAZ * UAX * A + VAZ * VAX * B _
            + NAZ * NAX * C
    End Sub


    ''' <summary>
    ''' Finds the nearest surface hit by the ray from CX..CZ along VX..VZ over all OR-sets. A hit
    ''' sets ICROSS = 1, IPR, ISBOX, CX1..CZ1 and TMN. A miss sets ICROSS = -1 and leaves IPR as it
    ''' was.
    ''' </summary>
    Public Sub CROSS()

        ' 1e10 stands for no hit yet, and the final test compares against the same value.
        TMN = 10000000000.0F
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            ' A bounding primitive below 99 is tried first. If the ray misses it from outside, or
            ' meets it beyond the best hit so far, the whole OR-set is skipped.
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
                    ' The primitive just left is skipped when it is an opaque plane or box with
                    ' positive sign, since such a ray cannot meet it again. Curved and transparent
                    ' ones are tested again.
                    If IPRA = IPR And ISGP(IPRA) > 0 And _
                    KPR(IPRA) < 3 And KSF(IPRA) <> 3 Then Continue For
                    CROSSP()
                    If ICROSS < 0 Then Continue For
                    ' TIN includes EPS1, and both the comparison with TMN and the recorded point
                    ' use it.
                    TIN = T + EPS1
                    If TIN >= TMN Then Continue For
                    ' calculate intersection point along the positive ray
                    XIN = VX * TIN + CX
                    YIN = VY * TIN + CY
                    ZIN = VZ * TIN + CZ
                    'IOUT = -1 : ray is located INSIDE of current object
                    If Not (KSF(IPRA) = 3 And IOUT = -1) Then
                        For IANDB = 1 To IANDMX(IOR)
                            If IANDB <> IAND Then
                                IPRB = MAND(IOR, IANDB)
                                Call INSIDE()
                                ' INSIDE gives 0 on a surface, which counts as inside here.
                                If INSD < 0 Then GoTo NEXTAND
                            End If
                        Next IANDB 'go test if new intersection is also inside
                    End If
                    ' A closer accepted hit replaces the best one so far.
                    TMN = TIN
                    CX1 = XIN
                    CY1 = YIN
                    CZ1 = ZIN
                    IPRX = IPRA
                    ISBOXX = ISBOX
NEXTAND:
                Next IAND
            Next IORB
        Next IBV
        If TMN = 10000000000.0F Then
            ICROSS = -1
            Exit Sub
        End If
        ICROSS = 1
        IPR = IPRX
        ISBOX = ISBOXX
    End Sub
    ''' <summary>
    ''' Sets T, the distance along the ray to primitive IPRA, and ICROSS 1 or -1. It works relative
    ''' to the primitive's centre, and ISGO = ISGP*IOUT makes a ray inside the primitive, or a
    ''' primitive with negative sign, take the far surface instead of the near one. Hits at T &lt;=
    ''' EPS2 count as misses.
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
            'plane, only t is needed                       PLANE
            Case 1
                ' A plane counts only when the ray heads against its signed normal. For example,
                ' normal (0, 0, 1) at the origin and a ray from z = 5 along (0, 0, -1) give VN = 1
                ' and T = 5.
                VN = -(VX * A + VY * B + VZ * C) * ISGO
                If VN <= 0.0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                T = (CMX * A + CMY * B + CMZ * C) / VN * ISGO
                If T <= EPS2 Then
                    ICROSS = -1
                    Exit Sub
                End If
            Case 2
                '                        BOX
                If VX <> 0.0 Then 'Find x,y,z if x intersection exists
                    SGVX = ISGO * Math.Sign(VX)
                    If SGVX > 0.0 Then
                        T = (-CMX - A) / VX
                    Else
                        T = (-CMX + A) / VX
                    End If
                    If Math.Abs(VY * T + CMY) > B Then GoTo TRYY
                    If Math.Abs(VZ * T + CMZ) > C Then GoTo TRYY
                    ' A face that fits but lies too close ends the test as a miss, without trying
                    ' the other axes.
                    If T > EPS2 Then
                        ISBOX = 1
                        Exit Sub
                    Else
                        ICROSS = -1
                        Exit Sub
                    End If
                End If
TRYY:
                If VY <> 0.0 Then
                    SGVY = ISGO * Math.Sign(VY)
                    If SGVY > 0.0 Then
                        T = (-CMY - B) / VY
                    Else
                        T = (-CMY + B) / VY
                    End If
                    If Math.Abs(VX * T + CMX) > A Then GoTo TRYZ
                    If Math.Abs(VZ * T + CMZ) > C Then GoTo TRYZ
                    If T > EPS2 Then
                        ISBOX = 2
                        Exit Sub
                    Else
                        ICROSS = -1
                        Exit Sub
                    End If
                End If
TRYZ:
                If VZ <> 0.0 Then
                    SGVZ = ISGO * Math.Sign(VZ)
                    If SGVZ > 0.0 Then
                        T = (-CMZ - C) / VZ
                    Else
                        T = (-CMZ + C) / VZ
                    End If
                    If Math.Abs(VX * T + CMX) > A Then GoTo NOBOX
                    If Math.Abs(VY * T + CMY) > B Then GoTo NOBOX
                    If T > EPS2 Then
                        ISBOX = 3
                        Exit Sub
                    Else
                        ICROSS = -1
                        Exit Sub
                    End If
                End If
NOBOX:
                ICROSS = -1
                Exit Sub
                '                          QUADRIC
            Case 3
                ' Putting C + T·V into the quadric gives AC·T² + 2·BC·T + CC = 0, with DC the
                ' quarter discriminant. For a sphere of radius 2 (coefficients 0.25) and a ray
                ' from (-5, 0, 0) along +x: AC = 0.25, BC = -1.25, CC = 5.25, DC = 0.25, T = 3,
                ' the point x = -2.
                AC = VX * VX * A + VY * VY * B + VZ * VZ * C
                BC = CMX * VX * A + CMY * VY * B + CMZ * VZ * C
                CC = CMX * CMX * A + CMY * CMY * B + CMZ * CMZ * C - 1
                ' Cross terms count twice in AC and CC but once in BC, since BC is half the linear
                ' coefficient.
                If IROTP(IPRA) <> 0 Then
                    AXY = AXYP(IPRA)
                    AYZ = AYZP(IPRA)
                    AZX = AZXP(IPRA)
                    AC = AC + 2 * (VX * VY * AXY + VY * VZ * AYZ + VZ * VX * AZX)
                    BC = BC + (CMX * VY + CMY * VX) * AXY + (CMY * VZ + CMZ * VY) * AYZ + (CMZ * VX + CMX * VZ) * AZX
                    CC = CC + 2 * (CMX * CMY * AXY + CMY * CMZ * AYZ + CMZ * CMX * AZX)
                End If
                '  end of irot .eq.1
                ' A ray along a left-out axis, as along a cylinder, gives AC = 0 and meets no wall.
                DC = BC * BC - AC * CC
                If DC < 0.0 Or AC = 0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                ' With AC > 0, ISGO > 0 takes the smaller root, the entry point, and ISGO < 0 the
                ' larger one, the exit.
                If ISGO > 0 Then
                    T = (-BC - Math.Sqrt(DC)) / AC
                Else
                    T = (-BC + Math.Sqrt(DC)) / AC
                End If
                If T <= EPS2 Then
                    ICROSS = -1
                    Exit Sub
                End If

                '                                DOUBLE QUADRIC
            Case 4
                ' Same equation without the -1 constant, solved in Double to limit rounding in the
                ' discriminant.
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
                    ACdbl = ACdbl + 2 * (VXdbl * VYdbl * AXYdbl + VYdbl * _
                    VZdbl * AYZdbl + VZdbl * VXdbl * AZXdbl)
                    BCdbl = BCdbl + (CMXdbl * VYdbl + CMYdbl * VXdbl) * AXYdbl _
                    + (CMYdbl * VZdbl + CMZdbl * VYdbl) * AYZdbl + _
                    (CMZdbl * VXdbl + CMXdbl * VZdbl) * AZXdbl
                    CCdbl = CCdbl + 2 * (CMXdbl * CMYdbl * AXYdbl + CMYdbl * _
                    CMZdbl * AYZdbl + CMZdbl * CMXdbl * AZXdbl)
                End If
                AC = ACdbl
                BC = BCdbl
                CC = CCdbl
                ' AC = 0 leaves the linear equation 2·BC·T + CC = 0, solved at LINEAR.
                If AC = 0 Then GoTo LINEAR

                DCdbl = BCdbl * BCdbl - ACdbl * CCdbl
                DC = DCdbl
                '  end of irot.eq.1
                If DC < 0.0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                If ISGO > 0 Then
                    T = (-BC - Math.Sqrt(DC)) / AC
                Else
                    T = (-BC + Math.Sqrt(DC)) / AC
                End If
                If T <= EPS2 Then
                    ICROSS = -1
                    Exit Sub
                End If
                Exit Select

LINEAR:
                If BC = 0 Then
                    ICROSS = -1
                    Exit Sub
                End If
                T = -CC / (2 * BC)
                If T <= EPS2 Then
                    ICROSS = -1
                    Exit Sub
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Tests point XIN, YIN, ZIN against primitive IPRB: INSD &gt; 0 inside, &lt; 0 outside, 0 on
    ''' the surface. A negative ISGP turns the test around for boxes and quadrics.
    ''' </summary>
    Public Sub INSIDE()

        CMX = XIN - XM(IPRB)
        CMY = YIN - YM(IPRB)
        CMZ = ZIN - ZM(IPRB)
        ISG = ISGP(IPRB)
        '                                                 INSD=0-ISGN(ISG*FINSD)
        '                  it means - Sign of array variable
        Select Case KPR(IPRB)
            Case 1
                ' Inside a plane is the side opposite its normal. For example, normal (0, 0, 1) at
                ' the origin makes z = -1 inside (INSD = 1). A negative sign is already folded
                ' into the normal by INITPR.
                INSD = 0 - Math.Sign(AP(IPRB) * CMX + BP(IPRB) * CMY + CP(IPRB) * CMZ)
                Exit Sub
            Case 2
                ' The box starts as outside (-ISG) and returns ISG only when all three offsets are
                ' within the half sizes.
                INSD = 0 - ISG
                If Math.Abs(CMX) > AP(IPRB) Then Exit Sub
                If Math.Abs(CMY) > BP(IPRB) Then Exit Sub
                If Math.Abs(CMZ) > CP(IPRB) Then Exit Sub
                INSD = ISG
                Exit Sub
            Case 3
                ' FINSD is negative inside the quadric. The radius-2 sphere gives FINSD = -1 at
                ' its centre, and INSD = 1 with ISG = 1.
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) _
                    + CMZ * CMZ * CP(IPRB) - 1
                If IROTP(IPRB) <> 0 Then
                    FINSD = FINSD + 2 * (CMX * CMY * AXYP(IPRB) + CMY * CMZ _
                           * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                End If
                '   end of irot.eq.1
            Case 4
                FINSD = CMX * CMX * AP(IPRB) + CMY * CMY * BP(IPRB) _
                    + CMZ * CMZ * CP(IPRB)
                If IROTP(IPRB) <> 0 Then
                    FINSD = FINSD + 2 * (CMX * CMY * AXYP(IPRB) + CMY * CMZ _
                            * AYZP(IPRB) + CMZ * CMX * AZXP(IPRB))
                    INSD = 0 - Math.Sign(ISG * FINSD)
                    Exit Sub
                End If
                '   end of irot.eq.1
            Case Else
                Exit Sub
        End Select
        INSD = 0 - Math.Sign(ISG * FINSD)

    End Sub

    ''' <summary>
    ''' Shades the hit found by CROSS. It moves the ray origin to the hit point, gets the normal,
    ''' colour and reflectance, then adds ambient, diffuse and highlight light for each lamp to RD,
    ''' GR, BL, all scaled by ENERGY.
    ''' </summary>
    Public Sub RAYINT()

        CX = CX1
        CY = CY1
        CZ = CZ1
        NORMAL()
        ' Texture rewrites the primitive's stored colour, so it must run before the colour is read
        ' below.
        If KTX(IPR) <> 0 Then
            TXTR()
        End If
        'General rule:
        '      reflection and refraction: ksf = 2 or 3 respectively.
        '           The case (ksf = 3) is complicated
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
            ' COSTH is the cosine between the normal and the reversed light direction. A surface
            ' facing away gets no diffuse light and no highlight.
            COSTH = -(NX * LX + NY * LY + NZ * LZ)
            BRIGHT = 1
            If COSTH < 0.0 Then
                BRIGHT = 0
            Else
                ' SHADOW overwrites shared scratch such as T, CMX, ISBOX, IPRA and the CROSS loop
                ' indices. It restores VX..VZ and IOUT and leaves NX..NZ, ILG and IPR alone.
                Call SHADOW()
                If BRIGHT = 0.0 Then GoTo NEXTLIGHT
                ' BRE is the light reaching the point: intensity times shadow factor times ray
                ' energy.
                BRE = LGT * BRIGHT * ENERGY
                DIFF = CDIFF(IPR) * COSTH * BRE
                RD = RD + DIFF * IRP
                GR = GR + DIFF * IGP
                BL = BL + DIFF * IBP
            End If
            If SR = 0 Then Continue For
            ' A highlight needs SR > 0, a non-zero ILGT and an unshadowed lamp.
            If ILGT(IPR) = 0 Or BRIGHT = 0 Then Continue For
            ' H is the half vector of the reversed light and the reversed ray. The highlight
            ' SR·cos^KPLGT·BRE·ILGT goes equally to all channels; SR 0.5, cos 0.9, KPLGT 10, BRE 1
            ' and ILGT 100 give about 17.4.
            HAX = -(LX + VX)
            HAY = -(LY + VY)
            HAZ = -(LZ + VZ)
            HAN = Math.Sqrt(HAX * HAX + HAY * HAY + HAZ * HAZ)
            HX = HAX / HAN
            HY = HAY / HAN
            HZ = HAZ / HAN
            COSBT = NX * HX + NY * HY + NZ * HZ
            If COSBT <= 0.0F Then Continue For
            HL = SR * Math.Pow(COSBT, KPLGT(IPR)) _
                * BRE * ILGT(IPR)
            RD = RD + HL
            GR = GR + HL
            BL = BL + HL
NEXTLIGHT:
        Next ILG
    End Sub
    ''' <summary>
    ''' Sets the unit normal at CX..CZ on primitive IPR, turned toward the incoming side by ISGO, or
    ''' for boxes by the ray direction itself.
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
                Select Case ISBOX
                    Case 1
                        ' A box normal opposes the ray along face axis ISBOX; a ray with VX > 0 on
                        ' an x face gets (-1, 0, 0).
                        NX = 0 - Math.Sign(VX)
                        NY = 0.0F
                        NZ = 0.0F
                        Exit Sub
                    Case 2
                        NX = 0.0F
                        NY = 0 - Math.Sign(VY)
                        NZ = 0.0F
                        Exit Sub
                    Case 3
                        NX = 0.0F
                        NY = 0.0F
                        NZ = 0 - Math.Sign(VZ)
                        Exit Sub
                End Select
            Case 3, 4
                '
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
                '   end of irot.eq.1
                NAN = Math.Sqrt(NAX * NAX + NAY * NAY + NAZ * NAZ)
                ' A zero gradient, as at the tip of a double cone, would divide by zero; this
                ' leaves a zero normal instead.
                If NAN = 0 Then NAN = 1
                NN = 1 / NAN * ISGO
                NX = NAX * NN
                NY = NAY * NN
                NZ = NAZ * NN
        End Select
    End Sub

    ''' <summary>
    ''' Finds how much light from the lamp in LX..LZ reaches CX..CZ, tracing along -L through the
    ''' same sets as CROSS. With directional lamps there is no distance limit. An opaque blocker
    ''' sets BRIGHT to 0 and ends the search, while each transparent one multiplies BRIGHT by
    ''' CTRNSP; the ray and IOUT are restored at SHADOWEND on both exits.
    ''' </summary>
    Public Sub SHADOW()

        VXT = VX
        VYT = VY
        VZT = VZ
        VX = -LX
        VY = -LY
        VZ = -LZ
        IOUTA = IOUT
        ' The shadow ray starts as outside, so CROSSP looks for entry surfaces.
        IOUT = 1
        For IBV = 1 To IBVMX
            IPRA = MBV(IBV)
            ' Unlike CROSS, a hit on the bound at any distance keeps the set.
            If IPRA < 99 Then
                CROSSP()
                If ICROSS < 0 Then
                    XIN = CX : YIN = CY : ZIN = CZ : IPRB = IPRA
                    INSIDE()
                    If INSD < 0 Then Continue For
                End If
                '
            End If
            For IORB = 1 To IORBMX(IBV)
                IOR = MOR(IBV, IORB)
                For IAND = 1 To IANDMX(IOR)
                    IPRA = MAND(IOR, IAND)
                    ' The primitive being shaded is skipped when its sign is positive, whatever
                    ' its kind.
                    If IPRA = IPR And ISGP(IPRA) > 0 Then Continue For
                    CROSSP()
                    If ICROSS < 0 Then Continue For
                    TIN = T + EPS1
                    XIN = VX * TIN + CX
                    YIN = VY * TIN + CY
                    ZIN = VZ * TIN + CZ
                    For IANDB = 1 To IANDMX(IOR)
                        If IANDB <> IAND Then
                            IPRB = MAND(IOR, IANDB)
                            Call INSIDE()
                            If INSD < 0 Then GoTo NEXTAND
                        End If
                    Next IANDB
                    If KSF(IPRA) <> 3 Then
                        BRIGHT = 0
                        GoTo SHADOWEND
                    Else
                        BRIGHT = CTRNSP(IPRA) * BRIGHT
                        ' After a transparent blocker the rest of that AND-set is skipped, but the
                        ' next AND-set is still tested.
                        Exit For
                    End If
NEXTAND:
                Next IAND
            Next IORB
        Next IBV
SHADOWEND:
        VX = VXT
        VY = VYT
        VZ = VZT
        IOUT = IOUTA
    End Sub

    ''' <summary>
    ''' Paints a pattern of size DTX into the colour of primitive IPR, using the hit point relative
    ''' to the primitive's centre. The stored colour holds until the next hit on that primitive
    ''' recomputes it.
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
                ' Checkerboard in x and y: each coordinate past DTX within its 2·DTX period flips
                ' ITX. Int rounds down, so with DTX 1, CMX = -0.5 gives -0.5 + 2 = 1.5 and flips.
                If CMX - Int(CMX / DTXTR2) * DTXTR2 > DTXTR Then _
                    ITX = 0 - ITX
                If CMY - Int(CMY / DTXTR2) * DTXTR2 > DTXTR Then _
                ITX = 0 - ITX
                If ITX = 1 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
            Case 2
                ' Bands along y cycle through six colours, and the +6 handles a negative Mod. The
                ' value is read as bits, 4 green, 2 red, 1 blue; CMY = 2.5 with DTX 1 gives 3, red
                ' and blue.
                JCOLR = (Int(CMY / DTXTR) Mod 6) + 1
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
                    ' TH is the angle about the z axis, brought into 0 to 2π below.
                    TH = Math.Atan(CMY / CMX)
                Else
                    TH = Math.Sign(CMY) * 1.5708
                End If
                If CMX < 0.0 Then TH = TH + 3.14159
                If TH < 0.0 Then TH = TH + 6.28318
                ' The z bands shift by 8 per turn, giving a helix. Since 8 is even, the parity
                ' matches across the 0/2π seam.
                If Math.Abs((Int(CMZ / DTXTR - 8 * TH / _
                    6.28318) Mod 2)) = 0 Then
                    IG(IPR) = 255
                Else
                    IG(IPR) = 0
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Fresnel reflectance: N is the refractive index, inverted inside. SR averages the two
    ''' polarizations, and TR = 1 - SR; N = 1.5 head-on gives NCOSP 1.5, SA = SB = 0.04, SR 0.04, TR
    ''' 0.96. With NCP2 &lt;= 0 (total reflection) NCOSP is left unset, and RAYST stops before
    ''' reading it because TR is 0.
    ''' </summary>
    Public Sub SRTR()

        N = RFRIND(IPR)
        If IOUT = -1 Then N = 1 / N
        COST = -(VX * NX + VY * NY + VZ * NZ)
        NCP2 = N * N + COST * COST - 1
        If NCP2 <= 0.0 Then
            SR = 1
            TR = 0
            '
        Else
            NCOSP = Math.Sqrt(NCP2)
            SA = Math.Pow((COST - NCOSP) / (COST + NCOSP), 2)
            N2COST = N * N * COST
            SB = Math.Pow((N2COST - NCOSP) / (N2COST + NCOSP), 2)
            SR = (SA + SB) / 2
            TR = 1 - SR
        End If
    End Sub

    ''' <summary>
    ''' Splits a transparent hit. The reflected share SR continues in place when it is at least
    ''' 0.01. The refracted share goes into PX..PZ, ENGYP and IOUTT for PUSH, with IPUSH = 1 only
    ''' when it is worth tracing.
    ''' </summary>
    Public Sub RAYST()

        ENGYA = ENERGY
        VXA = VX
        VYA = VY
        VZA = VZ
        ENERGY = SR * ENGYA
        'reflected ray
        If Not (ENERGY < 0.01) Then
            COS2 = 2 * COST
            VX = VX + COS2 * NX
            VY = VY + COS2 * NY
            VZ = VZ + COS2 * NZ
            IPULL = 0
        End If
        IPUSH = 0
        'refracted ray
        RASIO = 1.0F
        ' Beyond the first hit, the refracted part fades with the distance TMN, halving every 6
        ' units, and 0.4 of the lost part shows as object colour. TMN 6, TR 0.96 and energy 1 give
        ' ENGYP 0.48 and ENERGYADD 0.192.
        If ILVL > 1 Then RASIO = Math.Pow(0.5, TMN / 6)
        ENGYP = TR * ENGYA * RASIO
        ENERGYADD = TR * ENGYA * (1.0F - RASIO) * 0.4
        RD = RD + ENERGYADD * IRP
        GR = GR + ENERGYADD * IGP
        BL = BL + ENERGYADD * IBP
        If ENGYP < 0.01 Then Exit Sub
        ' Refracted direction (V + (COST - NCOSP)·N) / N, where NCOSP is N times the cosine of the
        ' refraction angle. Head-on with N 1.5, V = -N stays -N.
        CPW = COST - NCOSP
        PX = (VXA + CPW * NX) / N
        PY = (VYA + CPW * NY) / N
        PZ = (VZA + CPW * NZ) / N
        ' The refracted ray crosses the surface, so its inside flag is the opposite of the current
        ' one.
        IOUTT = 0 - IOUT
        IPUSH = 1
    End Sub
    ''' <summary>
    ''' Stores the refracted ray at slot ISTACK, already raised by the caller; its origin is the
    ''' current hit point.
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
    ''' Restores the ray at slot ISTACK, including its depth and IPR, which the self-skip test in
    ''' CROSS reads. The caller lowers ISTACK afterwards.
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
    ''' Draws the current sample as an opaque 0.1-long line at column IX and row IYSMX - IY, so IY 0
    ''' lands on row 479. It uses RD, GR, BL as capped by RT_main.
    ''' </summary>
    Public Sub OUTP(ByVal e As System.Windows.Forms.PaintEventArgs)

        g = e.Graphics

        Dim X1 As Single
        Dim X2 As Single
        Dim Y1 As Single
        Dim Y2 As Single

        Dim IA As Integer
        Dim IR As Integer
        Dim IG As Integer
        Dim IB As Integer
        Dim COL As Color


        X1 = IX
        Y1 = IYSMX - IY
        X2 = X1 + 0.1
        Y2 = Y1 + 0.1
        IA = 255
        IR = RD
        IG = GR
        IB = BL

        COL = Color.FromArgb(IA, IR, IG, IB)

        Using LinePen As New System.Drawing.Pen(COL, 1)
            g.DrawLine(LinePen, X1, Y1, X2, Y2)
        End Using

    End Sub
End Class
