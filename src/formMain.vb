''' <summary>
''' Collects red, green, blue and white readings at thirteen positions, turns them into per-channel
''' gains and writes them as interpolated per-pixel tables in text and binary form, each with a
''' mirrored copy. Load reads ini settings and command-line switches, sizes pMainData and pCSVData
''' and sets the mode; in auto mode, Shown chains the measure and save handlers and then closes.
''' btMEAS_Click fills pMainData through measData, measData_Manual or operator input, derives gains
''' with irohosei and fills pCSVData, which btSAVE_Click writes via genCSV and genBIN. btCALIB_Click
''' derives per-position coefficients. formUpdate keeps the buttons in step with pMainStatus, which
''' FormClosing reads to report the result.
''' </summary>
Public Class formMain
    ''' <summary>
    ''' Each value selects a button and label layout in formUpdate. nMEAS means results exist but
    ''' have not been saved, and both btSAVE_Click and FormClosing test for it.
    ''' </summary>
    Public Enum eMainStatus
        nERROR = -1
        nNONE = 0
        nIDLE = 1
        nRUN = 2
        nMEAS = 3
        nOK = 4
    End Enum

    ''' <summary>
    ''' nAuto selects each test pattern and reads the meters itself. nManual takes one dialog per
    ''' colour and copies pInputData, pInputDatax and pInputDatay.
    ''' </summary>
    Public Enum eMeasMode
        nAuto
        nManual
    End Enum

    ''' <summary>
    ''' Chooses the reader. The nCL200 path uses GET_EVXY, which returns brightness plus x and y.
    ''' The other path uses GET_T10EV, which returns brightness only.
    ''' </summary>
    Public Enum eMeasSel
        nCL200 'CL200A
        nT10 'T10A
    End Enum

    ''' <summary>
    ''' pT10Spd is appended to a READY_T10 command as a single digit, so these values go out as 0
    ''' and 1.
    ''' </summary>
    Public Enum eT10Spd
        nFast
        nSlow
    End Enum

    ''' <summary>
    ''' GET_T10EV compares pT10CCF with nOFF to pick one of its two query codes.
    ''' </summary>
    Public Enum eT10CCF
        nOFF
        nON
    End Enum

    ''' <summary>
    ''' nGBR and nGRB also index chrRGBMode, so they must stay 0 and 1 in that array's order. nINIT
    ''' means no channel order is known, and genCSV refuses to run with it.
    ''' </summary>
    Public Enum eRGBMode
        nINIT = -1
        nGBR
        nGRB
    End Enum

    ''' <summary>
    ''' nCalcM1 is set by /CAL1. It bases the luminance shares on position 6's raw brightness and
    ''' adds a normalisation pass that replaces the gains. nCalcM2 is the default set in Load.
    ''' </summary>
    Public Enum eCalcMode
        nCalcM1
        nCalcM2
    End Enum

    ''' <summary>
    ''' R, G, B and W are 0 to 3, so the colour loops can cast their counter straight to a pattern.
    ''' nOff (-1) is outside that range, and nBlk falls to the Else code in cmdUNC_TEST_PAT_SEL.
    ''' </summary>
    Public Enum eCol
        nOff = -1
        nR
        nG
        nB
        nW
        nBlk
    End Enum

    ''' <summary>
    ''' Grid row arithmetic. nBrtR + 3 × colour is the x row, nBrtG + 3 × colour the y row and nBrtB
    ''' + 3 × colour the brightness row, so red uses rows 1 to 3, green 4 to 6 and blue 7 to 9.
    ''' Gains go to nGainR + channel + 6, which is rows 10 to 12.
    ''' </summary>
    Public Enum eRow
        nBrtR = 1
        nBrtG = 2
        nBrtB = 3
        nGainR = 4
        nGainG = 5
        nGainB = 6
        nMAX_NUM = 7
    End Enum

    ''' <summary>
    ''' One measuring position. Indices 0 to 2 are red, green and blue; brt, xy_x, xy_y and orgbrt
    ''' have a fourth slot for white. The arrays stay Nothing until Initialize runs, and clearData
    ''' resets the measured parts before each run.
    ''' </summary>
    Public Structure sMainData
        ''' <summary>
        ''' Instrument ID, sent as two zero-padded digits in every per-position command. It comes
        ''' from the CL200_ID ini section, and btCALIB_Click sets it to 6 for position 0.
        ''' </summary>
        Public CL200 As Integer
        ''' <summary>
        ''' Pixel coordinate of the position. It is read from the Pixel section, doubled by /4K and
        ''' used as the knot for interpolation into pCSVData.
        ''' </summary>
        Public Pix As Integer
        ''' <summary>
        ''' Brightness used by the gain math. For red, green and blue it is orgbrt scaled by coef
        ''' (and also by colorcoef in nCalcM1). During calibration it holds the raw reading.
        ''' </summary>
        Public brt() As Integer
        Public xy_x() As Single
        Public xy_y() As Single
        Public normal() As Single
        Public normalRatio() As Single
        ''' <summary>
        ''' Final per-channel gain, at most 1 for positive readings. clearData resets it to 1.
        ''' </summary>
        Public gain() As Single
        ''' <summary>
        ''' Calibration coefficient per channel: position 6's reading divided by this position's
        ''' reading, so position 6 gets 1. initDatafromFile and /CL1 set every coefficient to 1.
        ''' </summary>
        Public coef() As Single
        ''' <summary>
        ''' Written by the gain step as the measured red/green share ratio divided by the model's
        ''' red/green ratio, and likewise for blue, with green fixed at 1. Only the nCalcM1 pass
        ''' multiplies brt by it.
        ''' </summary>
        Public colorcoef() As Single
        ''' <summary>
        ''' Raw averaged brightness before any coefficient, as read by a meter or typed in manual
        ''' mode.
        ''' </summary>
        Public orgbrt() As Integer
        Public measEnd As Boolean '20170424追加

        ''' <summary>
        ''' Must run once for each element before any other use. clearData, the colour loops and
        ''' logtoFile index these arrays without checking their size.
        ''' </summary>
        Public Sub Initialize()
            ReDim brt(3)
            ReDim xy_x(3)
            ReDim xy_y(3)
            ReDim gain(2)
            ReDim normal(2)
            ReDim normalRatio(2)
            ReDim coef(2)
            ReDim colorcoef(2)
            ReDim orgbrt(3)
        End Sub
    End Structure

    ''' <summary>
    ''' File name only; initDatafromFile joins it to the application directory.
    ''' </summary>
    Private Const MyIniFile As String = "DC_UNI_ADJ2.ini"
    ''' <summary>
    ''' Number of measuring positions. Several loops and initGrid use 0 To 12 directly, so these
    ''' must change together with this value.
    ''' </summary>
    Public Const PixelNumber As Integer = 13

    ''' <summary>
    ''' Indexed by eRGBMode. It is matched against RGB_MODE in the ini and against the /GBR and /GRB
    ''' switches, and shown in lbMODE.
    ''' </summary>
    Private ReadOnly chrRGBMode() As Object = {"GBR", "GRB"}

    Private pMainStatus As eMainStatus
    ''' <summary>
    ''' Set by /A. Shown then runs measure and save unattended, and formUpdate keeps Measure and
    ''' Save disabled.
    ''' </summary>
    Private pAutoMode As Boolean
    ''' <summary>
    ''' Set only when the whole command line is /W. Load then selects the white pattern, marks the
    ''' outcome and closes.
    ''' </summary>
    Private pAutoWhite As Boolean
    Private pMeasMode As eMeasMode
    ''' <summary>
    ''' Set by /4K. It doubles each Pix and gives pCSVData 4096 pixel columns instead of 2048.
    ''' </summary>
    Private p4Kmode As Boolean
    ''' <summary>
    ''' Set by /CL1 or btCALIB_Click. A single meter, addressed by pMainData(0).CL200, is used, and
    ''' measData_Manual moves it with the PLC instead of measData reading all thirteen at once.
    ''' </summary>
    Private pOneCL200 As Boolean ' MTX用ﾌﾗｸﾞ
    Private pCalcMode As eCalcMode ' 20180926 S InTest追加

    Private pSetting_ini As String
    Private pLog As String
    Private pOUT_CSV As String
    Private pOUT_LUT_SCC As String
    Private pOUT_FlipCSV As String
    Private pOUT_FlipLUT_SCC As String

    ''' <summary>
    ''' Lower bound applied to every interpolated pixel gain; the upper bound is 1.
    ''' </summary>
    Private pLimiGain As Single
    ''' <summary>
    ''' Readings kept per average. pAveNum + 2 are taken and the highest and lowest are dropped. A
    ''' value of 0 makes every average divide by zero.
    ''' </summary>
    Private pAveNum As Integer
    Private pRGBMode As eRGBMode
    Private pMesSel As Integer
    Private pT10Spd As Integer
    Private pT10CCF As Integer
    Private pT10Rng As Integer
    Private pCalibFile As String

    ''' <summary>
    ''' Gains per pixel. The first index, 0 to 2, is red, green or blue; the second is the 0-based
    ''' pixel. Load sizes it, clearData sets it to 1, btMEAS_Click fills it and genCSV and genBIN
    ''' read it.
    ''' </summary>
    Private pCSVData(,) As Single
    Private pMainData() As sMainData

    ''' <summary>
    ''' Set by FormClosing during an auto run. The measuring loops check it between steps and end
    ''' with error 999.
    ''' </summary>
    Private pIsCancel As Boolean
    Private nowdatey, nowdatem, nowdated As String
    Private filedatey, filedatem, filedated As String

    ''' <summary>
    ''' Operator values for the current colour in manual mode, one per position. They are read after
    ''' the input dialog returns without Abort.
    ''' </summary>
    Public pInputData() As Integer
    Public pInputDatax() As Single
    Public pInputDatay() As Single
    ''' <summary>
    ''' Set before each dialog is shown: a colour name, a position index, or -1 for the reference
    ''' step of measData_Calib.
    ''' </summary>
    Public pInfo As String
    Public pCalibmode As Boolean

    ''' <summary>
    ''' Results of the latest irohosei call. Rratio, Gratio and Bratio read them straight after
    ''' calling it, so the call and the read must stay paired.
    ''' </summary>
    Private RLYratio2 As Double
    Private GLYratio2 As Double
    Private BLYratio2 As Double

#Region "EVENT"
    Private Sub btEXIT_Click(sender As Object, e As EventArgs) Handles btEXIT.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the text tables and then the binary tables. A failure in either keeps the error code
    ''' set by that generator and skips the rest; success shows the elapsed seconds to two decimals.
    ''' </summary>
    Private Sub btSAVE_Click(sender As Object, e As EventArgs) Handles btSAVE.Click
        Dim sw As DateTime
        Dim ed As TimeSpan
        ' Only nMEAS holds a finished, unsaved measurement. After a save the status is nOK, so a
        ' second save is refused until the next measurement.
        If pMainStatus <> eMainStatus.nMEAS Then
            lbINFO.Text = "Can not save!!"
            Exit Sub
        End If
        lbINFO.Text = "Now Saving..."
        sw = DateTime.Now
        If Not genCSV() Then
            formUpdate(eMainStatus.nERROR)
            Exit Sub
        End If
        If Not genBIN() Then
            formUpdate(eMainStatus.nERROR)
            Exit Sub
        End If
        ed = DateTime.Now.Subtract(sw)
        formUpdate(eMainStatus.nOK, ed.TotalSeconds.ToString("0.00"))
    End Sub


    ''' <summary>
    ''' Runs one full measurement: ready the meters, collect four colours, derive gains per
    ''' position, then interpolate them across all pixels. Every failure sets nERROR and leaves
    ''' through Exit Try, so the Finally block still turns the pattern off, closes the meter port in
    ''' auto mode and writes the log.
    ''' </summary>
    Private Sub btMEAS_Click(sender As Object, e As EventArgs) Handles btMEAS.Click

        Dim ColorName() As Object = {"RED", "GREEN", "BLUE", "WHITE"}
        Dim form As Form = New formInput
        Dim sw As DateTime
        Dim ed As TimeSpan
        Dim gainmax As Single
        Dim maxbrt As Single
        Dim minratio As Single

        Dim p As Integer
        Dim t As Integer
        Dim s As Integer

        sw = DateTime.Now
        pIsCancel = False
        ' clearData resets readings and gains so nothing from an earlier run leaks in. Pix, CL200
        ' and coef are kept.
        clearData()
        formUpdate(eMainStatus.nRUN)

        Try
            If pMeasMode = eMeasMode.nAuto Then
                If pMesSel = eMeasSel.nCL200 Then
                    ' With one meter only the first ID is prepared; otherwise all thirteen are.
                    ' Readiness is retried once after waitloop(2) before giving up.
                    If Not READY_CL200(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                        waitloop(2)
                        If Not READY_CL200(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                            formUpdate(eMainStatus.nERROR)
                            Exit Try
                        End If
                    End If
                Else
                    If Not READY_T10(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                        waitloop(2)
                        If Not READY_T10(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                            formUpdate(eMainStatus.nERROR)
                            Exit Try
                        End If
                    End If
                End If
                ' The first cancel check comes after readiness. Later checks come before each
                ' colour and inside the readers.
                If pIsCancel Then
                    pErrorCode = "999"
                    pErrorCmmt = "User Canceled!!"
                    formUpdate(eMainStatus.nERROR)
                    Exit Try
                End If
            End If
            ' Per-position buffers, refilled by whichever reader runs for the current colour.
            Dim wx(PixelNumber - 1) As Single
            Dim wy(PixelNumber - 1) As Single
            Dim wEV(PixelNumber - 1) As Single
            gainmax = 0

            ' p is the colour: 0 red, 1 green, 2 blue, 3 white. These match eCol, so p can be cast
            ' to a test pattern.
            For p = 0 To 3
                If pIsCancel Then
                    pErrorCode = "999"
                    pErrorCmmt = "User Canceled!!"
                    formUpdate(eMainStatus.nERROR)
                    Exit Try
                End If
                If pMeasMode = eMeasMode.nAuto Then
                    lbINFO.Text = "UNC TESTPAT..."
                    ' In auto mode each colour first switches the test pattern, retrying once, and
                    ' then waitloop(2) runs before any reading.
                    If Not cmdUNC_TEST_PAT_SEL(CType(p, eCol)) Then
                        waitloop(2)
                        If Not cmdUNC_TEST_PAT_SEL(CType(p, eCol)) Then
                            formUpdate(eMainStatus.nERROR)
                            Exit Try
                        End If
                    End If
                    'PC start
                    waitloop(2)
                    If pIsCancel Then
                        pErrorCode = "999"
                        pErrorCmmt = "User Canceled!!"
                        formUpdate(eMainStatus.nERROR)
                        Exit Try
                    End If
                End If
                If pMeasMode = eMeasMode.nManual Then
                    ' The same dialog is reused for each colour. Abort cancels; any other result
                    ' takes the input arrays as they stand, so all 13 entries of each must be
                    ' filled.
                    pInfo = ColorName(p)
                    If form.ShowDialog() = DialogResult.Abort Then
                        pErrorCode = "999"
                        pErrorCmmt = "User Canceled!!"
                        formUpdate(eMainStatus.nERROR)
                        Exit Try
                    End If
                    For t = 0 To 12
                        wEV(t) = pInputData(t)
                        wx(t) = pInputDatax(t)
                        wy(t) = pInputDatay(t)
                    Next
                Else
                    ' Single-meter path: red and blue visit positions 0 to 12, green visits 12
                    ' down to 0, and white measures only station 7 and copies that value to every
                    ' position.
                    If pOneCL200 Then
                        If p = 3 Then
                            If Not measData_Manual(wEV, wx, wy, True) Then
                                formUpdate(eMainStatus.nERROR)
                                Exit Try
                            End If
                        ElseIf p = 1 Then 'Green
                            If Not measData_Manual(wEV, wx, wy, False, True) Then
                                formUpdate(eMainStatus.nERROR)
                                Exit Try
                            End If
                        Else
                            If Not measData_Manual(wEV, wx, wy) Then
                                formUpdate(eMainStatus.nERROR)
                                Exit Try
                            End If
                        End If
                    Else
                        ' measData reads all thirteen positions together under the current
                        ' pattern.
                        If Not measData(wEV, wx, wy) Then
                            formUpdate(eMainStatus.nERROR)
                            Exit Try
                        End If
                    End If
                End If


                For t = 0 To 12
                    ' orgbrt keeps the raw value. For red, green and blue, brt is scaled by coef;
                    ' white is kept raw. CInt rounds, so 480.6 is stored as 481.
                    pMainData(t).orgbrt(p) = CInt(wEV(t))
                    If p < 3 Then
                        pMainData(t).brt(p) = CInt(CSng(pMainData(t).orgbrt(p)) * pMainData(t).coef(p))
                    Else
                        pMainData(t).brt(p) = pMainData(t).orgbrt(p)
                    End If
                    pMainData(t).xy_x(p) = wx(t)
                    pMainData(t).xy_y(p) = wy(t)

                    ' Rows follow eRow: 1 + 3p for x, 2 + 3p for y and 3 + 3p for brightness. For
                    ' white (p = 3) that is rows 10 to 12, which the gain step writes again later.
                    DataGridView1(t, eRow.nBrtR + p * 3).Value = pMainData(t).xy_x(p).ToString
                    DataGridView1(t, eRow.nBrtG + p * 3).Value = pMainData(t).xy_y(p).ToString
                    DataGridView1(t, eRow.nBrtB + p * 3).Value = pMainData(t).orgbrt(p).ToString

                Next
            Next

            'Calc Gain
            Dim WsumXYZRing(PixelNumber - 1) As Single
            ' Per-position working arrays for the gain calculation. Index 6, the centre position,
            ' supplies the white point that every position aims at.
            Dim WsumXRing(PixelNumber - 1) As Single
            Dim WsumYRing(PixelNumber - 1) As Single
            Dim WwxWB(PixelNumber - 1) As Single
            Dim WwyWB(PixelNumber - 1) As Single
            Dim RxGainring(PixelNumber - 1) As Single
            Dim GxGainring(PixelNumber - 1) As Single
            Dim BxGainring(PixelNumber - 1) As Single
            Dim RyGainring(PixelNumber - 1) As Single
            Dim GyGainring(PixelNumber - 1) As Single
            Dim ByGainring(PixelNumber - 1) As Single
            Dim tmpRGGain(PixelNumber - 1) As Single
            Dim tmpBGGain(PixelNumber - 1) As Single
            Dim RGGainring(PixelNumber - 1) As Single
            Dim BGGainring(PixelNumber - 1) As Single
            Dim RxyGain(PixelNumber - 1) As Single
            Dim GxyGain(PixelNumber - 1) As Single
            Dim BxyGain(PixelNumber - 1) As Single

            ' Converts the three primaries to XYZ. For each one, Y/y equals X + Y + Z and x·Y/y
            ' equals X, so these sums describe the white mix at this position. Example: brt 300 at
            ' y 0.3 adds 1000 to WsumXYZRing.
            For p = 0 To PixelNumber - 1
                WsumXYZRing(p) = pMainData(p).brt(0) / pMainData(p).xy_y(0) + pMainData(p).brt(1) / pMainData(p).xy_y(1) + pMainData(p).brt(2) / pMainData(p).xy_y(2)
                WsumXRing(p) = pMainData(p).xy_x(0) * pMainData(p).brt(0) / pMainData(p).xy_y(0) + pMainData(p).xy_x(1) * pMainData(p).brt(1) / pMainData(p).xy_y(1) + pMainData(p).xy_x(2) * pMainData(p).brt(2) / pMainData(p).xy_y(2)
                WsumYRing(p) = pMainData(p).brt(0) + pMainData(p).brt(1) + pMainData(p).brt(2)

                ' nCalcM1 keeps each position's own chromaticities but uses position 6's raw
                ' brightness, so at this step positions differ only through their colour
                ' coordinates.
                If pCalcMode = eCalcMode.nCalcM1 Then 'Org計算
                    WsumXYZRing(p) = pMainData(6).orgbrt(0) / pMainData(p).xy_y(0) + pMainData(6).orgbrt(1) / pMainData(p).xy_y(1) + pMainData(6).orgbrt(2) / pMainData(p).xy_y(2)
                    WsumXRing(p) = pMainData(p).xy_x(0) * pMainData(6).orgbrt(0) / pMainData(p).xy_y(0) + pMainData(p).xy_x(1) * pMainData(6).orgbrt(1) / pMainData(p).xy_y(1) + pMainData(p).xy_x(2) * pMainData(6).orgbrt(2) / pMainData(p).xy_y(2)
                    WsumYRing(p) = pMainData(6).orgbrt(0) + pMainData(6).orgbrt(1) + pMainData(6).orgbrt(2)
                End If

            Next

            For p = 0 To PixelNumber - 1
                ' Each entry gets the same value, the chromaticity of position 6's mix: x =
                ' X/(X+Y+Z) and y = Y/(X+Y+Z). The ratio calls below read index 6.
                WwxWB(p) = WsumXRing(6) / WsumXYZRing(6)
                WwyWB(p) = WsumYRing(6) / WsumXYZRing(6)
            Next

            For p = 0 To PixelNumber - 1
                ' Model shares: irohosei returns the share of luminance each primary needs for the
                ' position's red, green and blue to mix to the centre white point, which is passed
                ' as both start and target.
                RxGainring(p) = CSng(Rratio(pMainData(p).xy_x(0), pMainData(p).xy_y(0), pMainData(p).xy_x(1), pMainData(p).xy_y(1), pMainData(p).xy_x(2), pMainData(p).xy_y(2), WwxWB(6), WwyWB(6), WwxWB(6), WwyWB(6)))
                GxGainring(p) = CSng(Gratio(pMainData(p).xy_x(0), pMainData(p).xy_y(0), pMainData(p).xy_x(1), pMainData(p).xy_y(1), pMainData(p).xy_x(2), pMainData(p).xy_y(2), WwxWB(6), WwyWB(6), WwxWB(6), WwyWB(6)))
                BxGainring(p) = CSng(Bratio(pMainData(p).xy_x(0), pMainData(p).xy_y(0), pMainData(p).xy_x(1), pMainData(p).xy_y(1), pMainData(p).xy_x(2), pMainData(p).xy_y(2), WwxWB(6), WwyWB(6), WwxWB(6), WwyWB(6)))

                ' Measured shares of luminance. Example: brt 300, 600 and 100 give 0.3, 0.6 and
                ' 0.1. In nCalcM1 every position uses position 6's raw values.
                RyGainring(p) = CSng(pMainData(p).brt(0) / (pMainData(p).brt(0) + pMainData(p).brt(1) + pMainData(p).brt(2)))
                GyGainring(p) = CSng(pMainData(p).brt(1) / (pMainData(p).brt(0) + pMainData(p).brt(1) + pMainData(p).brt(2)))
                ByGainring(p) = CSng(pMainData(p).brt(2) / (pMainData(p).brt(0) + pMainData(p).brt(1) + pMainData(p).brt(2)))

                If pCalcMode = eCalcMode.nCalcM1 Then 'Org計算
                    RyGainring(p) = CSng(pMainData(6).orgbrt(0) / (pMainData(6).orgbrt(0) + pMainData(6).orgbrt(1) + pMainData(6).orgbrt(2)))
                    GyGainring(p) = CSng(pMainData(6).orgbrt(1) / (pMainData(6).orgbrt(0) + pMainData(6).orgbrt(1) + pMainData(6).orgbrt(2)))
                    ByGainring(p) = CSng(pMainData(6).orgbrt(2) / (pMainData(6).orgbrt(0) + pMainData(6).orgbrt(1) + pMainData(6).orgbrt(2)))
                End If

                ' Model ratios of red and of blue to green.
                tmpRGGain(p) = RxGainring(p) / GxGainring(p)
                tmpBGGain(p) = BxGainring(p) / GxGainring(p)

                ' Measured ratios of red and of blue to green.
                RGGainring(p) = RyGainring(p) / GyGainring(p)
                BGGainring(p) = ByGainring(p) / GyGainring(p)

                ' Compares the measured red/green ratio with the model's. Example: measured
                ' 0.3/0.6 = 0.5 against model 0.25/0.6 ≈ 0.4167 gives 1.2 for red. Green is the
                ' reference, so it stays 1.
                pMainData(p).colorcoef(0) = RGGainring(p) / tmpRGGain(p)
                pMainData(p).colorcoef(1) = 1
                pMainData(p).colorcoef(2) = BGGainring(p) / tmpBGGain(p)

                ' Model share divided by measured share for each channel. Example: model 0.25, 0.6
                ' and 0.15 against measured 0.3, 0.6 and 0.1 give 0.833, 1.0 and 1.5, which the
                ' next loop scales to 0.556, 0.667 and 1.000.
                RxyGain(p) = RxGainring(p) / RyGainring(p)
                GxyGain(p) = GxGainring(p) / GyGainring(p)
                BxyGain(p) = BxGainring(p) / ByGainring(p)
            Next

            ' 20170424 Coef固定しない
            For p = 0 To PixelNumber - 1
                ' gainmax ends as the largest of the three ratios. Dividing by it makes the
                ' strongest channel exactly 1 and the others below 1, so the gains only attenuate.
                ' With the numbers above the gains are 0.770, 0.900 and 1.000.
                gainmax = RxyGain(p)
                If gainmax < GxyGain(p) Then
                    gainmax = GxyGain(p)
                End If
                If gainmax < BxyGain(p) Then
                    gainmax = BxyGain(p)
                End If

                pMainData(p).gain(0) = RxyGain(p) / gainmax
                pMainData(p).gain(1) = GxyGain(p) / gainmax
                pMainData(p).gain(2) = BxyGain(p) / gainmax

                For t = 0 To 2
                    ' Shown in rows 10 to 12. In nCalcM1 mode these values are replaced below and
                    ' the grid is rewritten.
                    DataGridView1(p, eRow.nGainR + t + 6).Value = pMainData(p).gain(t).ToString("0.0000")
                Next

            Next

            ' nCalcM1 recomputes brt with both coefficients and replaces the gains just derived.
            ' The two loops are separate because every ratio in the second one divides by green's
            ' normal, which must exist for all positions first.
            If pCalcMode = eCalcMode.nCalcM1 Then ' 20180926 S
                For p = 0 To 2

                    For t = 0 To PixelNumber - 1
                        ' maxbrt ends as the largest brt over all positions for this colour.
                        ' normal is therefore 1 at the brightest position and below 1 elsewhere. A
                        ' colour whose readings are all zero divides by zero.
                        pMainData(t).brt(p) = CInt(CSng(pMainData(t).orgbrt(p)) * pMainData(t).coef(p) * pMainData(t).colorcoef(p))
                        If t = 0 Then
                            maxbrt = pMainData(t).brt(p)
                        Else
                            If maxbrt < pMainData(t).brt(p) Then
                                maxbrt = pMainData(t).brt(p)
                            End If
                        End If

                    Next
                    ' Example: a brt of 450 with the brightest position at 500 gives normal 0.9.
                    For t = 0 To PixelNumber - 1
                        pMainData(t).normal(p) = CSng(pMainData(t).brt(p)) / maxbrt
                    Next
                Next
                ' For green the ratio is its own normal divided by itself, so every green gain
                ' comes out as 1.
                For p = 0 To 2
                    For t = 0 To PixelNumber - 1
                        ' minratio ends as the smallest ratio across positions. The gain
                        ' (smallest ratio / own ratio) brings every position down to the weakest
                        ' one. For example, ratios of 0.9, 1.0 and 1.1 give gains of 1.000, 0.900
                        ' and 0.818.
                        pMainData(t).normalRatio(p) = pMainData(t).normal(p) / pMainData(t).normal(1)
                        If t = 0 Then
                            minratio = pMainData(t).normalRatio(p)
                        Else
                            If minratio > pMainData(t).normalRatio(p) Then
                                minratio = pMainData(t).normalRatio(p)
                            End If
                        End If
                    Next
                    For t = 0 To PixelNumber - 1
                        pMainData(t).gain(p) = minratio / pMainData(t).normalRatio(p)
                        DataGridView1(t, eRow.nGainR + p + 6).Value = pMainData(t).gain(p).ToString("0.0000")

                    Next
                Next
            End If  'End 20180926 S

            ' Pixel is the column count of pCSVData (2048 or 4096). p runs from 1 while columns
            ' start at 0, hence p - 1. Pix must rise strictly from position 0 to 12, because each
            ' segment divides by the gap between neighbours.
            Dim Pixel As Integer = UBound(pCSVData, 2) + 1
            For p = 1 To Pixel
                For t = 0 To 2
                    ' Pixels up to the first position extend the line through positions 0 and 1.
                    ' Pixels beyond the last position extend the line through the last two.
                    If p <= pMainData(0).Pix Then
                        pCSVData(t, p - 1) = (p - pMainData(0).Pix) * (pMainData(1).gain(t) - pMainData(0).gain(t)) / (pMainData(1).Pix - pMainData(0).Pix) + pMainData(0).gain(t)
                    Else
                        If p > pMainData(UBound(pMainData)).Pix Then
                            pCSVData(t, p - 1) = (p - pMainData(UBound(pMainData)).Pix) * (pMainData(UBound(pMainData)).gain(t) - pMainData(UBound(pMainData) - 1).gain(t)) / (pMainData(UBound(pMainData)).Pix - pMainData(UBound(pMainData) - 1).Pix) + pMainData(UBound(pMainData)).gain(t)
                        Else
                            ' Finds the segment with Pix(s) < p ≤ Pix(s + 1) and interpolates
                            ' linearly. Example: Pix 100 and 260 with gains 0.90 and 0.94 give
                            ' (180 − 100) × 0.04 / 160 + 0.90 = 0.92 at pixel 180.
                            For s = 0 To PixelNumber - 1
                                If p > pMainData(s).Pix And p <= pMainData(s + 1).Pix Then
                                    pCSVData(t, p - 1) = (p - pMainData(s).Pix) * (pMainData(s + 1).gain(t) - pMainData(s).gain(t)) / (pMainData(s + 1).Pix - pMainData(s).Pix) + pMainData(s).gain(t)

                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    ' Clamps to the range pLimiGain to 1. The lower bound is applied last, so it
                    ' wins if pLimiGain is above 1. With the default 0.8, a value of 0.75 becomes
                    ' 0.8 and 1.02 becomes 1.
                    If pCSVData(t, p - 1) > 1 Then
                        pCSVData(t, p - 1) = 1
                    End If
                    If pCSVData(t, p - 1) < pLimiGain Then ' 2.0.0.2 20180228
                        pCSVData(t, p - 1) = pLimiGain
                    End If
                Next

            Next

            ' Success ends in nMEAS, which enables Save and makes FormClosing ask before the
            ' results are discarded.
            ed = DateTime.Now.Subtract(sw)
            formUpdate(eMainStatus.nMEAS, ed.TotalSeconds.ToString("0.00"))
            Exit Try

        Catch ex As Exception
            ' Any exception during the run, such as a failed numeric conversion, is reported as
            ' 006 with its message.
            pErrorCode = "006"
            pErrorCmmt = "Measurement Except.:" & ex.Message
            formUpdate(eMainStatus.nERROR)

        Finally
            ' Runs on every exit path. In auto mode the meter port is closed and the pattern
            ' turned off with eCol.nOff. The log is written even after an error and shows whatever
            ' was collected.
            If pMeasMode = eMeasMode.nAuto Then
                ComClose_CL200()
                cmdUNC_TEST_PAT_SEL(eCol.nOff)
            End If
            logtoFile()
        End Try
    End Sub

    ''' <summary>
    ''' Calibrates the positions against a reference reading. measData_Calib reads the reference and
    ''' then each position, coef becomes position 6's reading divided by each position's reading,
    ''' and CalibtoFile stores the result. Auto, one-meter and calibration mode are forced here
    ''' whatever the command line said.
    ''' </summary>
    Private Sub btCALIB_Click(sender As Object, e As EventArgs) Handles btCALIB.Click
        Dim p As Integer
        Dim t As Integer
        Dim measR() As Single
        Dim measG() As Single
        Dim measB() As Single

        pIsCancel = False
        pAutoMode = False
        pMeasMode = eMeasMode.nAuto
        pOneCL200 = True
        pCalibmode = True
        ' With pOneCL200 set, READY_CL200 and the readers address only pMainData(0).CL200, so this
        ' chooses the ID used throughout calibration.
        pMainData(0).CL200 = 6
        clearData()
        formUpdate(eMainStatus.nRUN)
        '2.0.0.3補正終了

        Dim cmntdata() As String = {"PIXEL", "Brt R", "Brt G", "Brt B", "Coef R", "Coef G", "Coef B"}

        ' Relabels the grid for calibration: brightness in rows 1 to 3 and coefficients in rows 4
        ' to 6.
        For p = 0 To 6
            DataGridView1.Rows(p).HeaderCell.Value = cmntdata(p)
        Next


        Try

            If pMeasMode = eMeasMode.nAuto Then
                If pMesSel = eMeasSel.nCL200 Then
                    If Not READY_CL200(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                        waitloop(2)
                        If Not READY_CL200(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                            formUpdate(eMainStatus.nERROR)
                            Exit Try
                        End If
                    End If
                Else
                    If Not READY_T10(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                        waitloop(2)
                        If Not READY_T10(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                            formUpdate(eMainStatus.nERROR)
                            Exit Try
                        End If
                    End If
                End If
                If pIsCancel Then
                    pErrorCode = "999"
                    pErrorCmmt = "User Canceled!!"
                    formUpdate(eMainStatus.nERROR)
                    Exit Try
                End If
            End If

            ' Indices 0 to 12 receive each position's reading and index 13 (PixelNumber) the
            ' reference, so 14 elements are needed.
            ReDim measR(13)
            ReDim measG(13)
            ReDim measB(13)
            If pIsCancel Then
                pErrorCode = "999"
                pErrorCmmt = "User Canceled!!"
                formUpdate(eMainStatus.nERROR)
                Exit Try
            End If

            If Not measData_Calib(measR, measG, measB) Then
                formUpdate(eMainStatus.nERROR)
                Exit Try
            End If

            For p = 0 To PixelNumber - 1
                pMainData(p).brt(0) = CInt(measR(p))
                pMainData(p).brt(1) = CInt(measG(p))
                pMainData(p).brt(2) = CInt(measB(p))

            Next

            ' Example: position 6 reads 500 and position p reads 480, giving coef 1.0417. Position
            ' 6 gets 1 unless its reading is 0. The / operator yields a Double, so a zero reading
            ' produces infinity rather than an exception.
            For t = 0 To 2
                For p = 0 To PixelNumber - 1
                    pMainData(p).coef(t) = CSng(pMainData(6).brt(t) / pMainData(p).brt(t))
                Next
            Next

            For p = 0 To PixelNumber - 1
                DataGridView1(p, 1).Value = pMainData(p).brt(0).ToString
                DataGridView1(p, 2).Value = pMainData(p).brt(1).ToString
                DataGridView1(p, 3).Value = pMainData(p).brt(2).ToString
                DataGridView1(p, 4).Value = pMainData(p).coef(0).ToString
                DataGridView1(p, 5).Value = pMainData(p).coef(1).ToString
                DataGridView1(p, 6).Value = pMainData(p).coef(2).ToString
            Next

            If Not CalibtoFile() Then
                pErrorCode = "010"
                pErrorCmmt = "Calibration File Error!!"
                formUpdate(eMainStatus.nERROR)
                Exit Try

            End If

            ' Measure and Save stay disabled after calibration. formUpdate also blocks them for as
            ' long as pCalibmode is set.
            formUpdate(eMainStatus.nOK)
            btMEAS.Enabled = False
            btSAVE.Enabled = False
            Exit Try

        Catch ex As Exception
            pErrorCode = "005"
            pErrorCmmt = "Calibration Except.:" & ex.Message
            formUpdate(eMainStatus.nERROR)

        Finally
            ' pMeasMode was forced to nAuto, so cleanup always runs here. Calibration writes no
            ' log.
            If pMeasMode = eMeasMode.nAuto Then
                ComClose_CL200()
                cmdUNC_TEST_PAT_SEL(eCol.nOff)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Decides whether the window may close and, when it may, reports the final status through
    ''' END_csv_.
    ''' </summary>
    Private Sub formMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' A running auto measurement is not closed at once. The request only sets pIsCancel and is
        ' refused; the measuring code then stops itself with error 999, and a later close goes
        ' through.
        If pMainStatus = eMainStatus.nRUN And pMeasMode = eMeasMode.nAuto Then
            pIsCancel = True
            e.Cancel = True
            Exit Sub
        End If

        ' While either communication link reports activity, closing is refused.
        If IsPJCommRunning Or IsCL200CommRunning Then
            lbSTATUS.Text = "Device Running ... Exit Cancel!!"
            e.Cancel = True
            Exit Sub
        End If

        'データ保存してない場合はﾒｯｾｰｼﾞ表示して終了確認
        If pMainStatus = eMainStatus.nMEAS Then
            ' Answering No keeps the window open together with the unsaved results.
            If MsgBox("Data Not Save!!" & vbCrLf & "Exit Now??", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question) = MsgBoxResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If


        ' Any status other than nOK or nERROR (idle, running or unsaved) is recorded as a user
        ' cancel.
        If pMainStatus <> eMainStatus.nOK And pMainStatus <> eMainStatus.nERROR Then
            pErrorCode = "999"
            pErrorCmmt = "User Canceled!!"
            formUpdate(eMainStatus.nERROR)
        End If

        ' Error 001 means the END.csv entry could not be read from the ini file, so no result is
        ' written in that case.
        If pMainStatus = eMainStatus.nOK Then
            END_csv_(eEND_CSV.nOK, "", "", False)
        ElseIf pErrorCode <> "001" Then
            END_csv_(eEND_CSV.nERR, pErrorCode, pErrorCmmt, False)
        End If

    End Sub


    ''' <summary>
    ''' Order matters. Defaults come first, then the arrays, then the ini file (which fills Pix and
    ''' CL200), then the switches (/4K doubles the Pix just read). Only then is pCSVData sized by
    ''' p4Kmode and clearData, which needs it, run.
    ''' </summary>
    Private Sub formMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "[SERVICE] DC Color Uniformity Adjustment Ver" + My.Application.Info.Version.ToString
        ' nNONE rebuilds the grid and disables the buttons until loading finishes.
        formUpdate(eMainStatus.nNONE)
        pAutoMode = False
        pAutoWhite = False
        pMeasMode = eMeasMode.nAuto
        p4Kmode = False
        pRGBMode = eRGBMode.nINIT
        pOneCL200 = False
        pCalibmode = False
        pCalcMode = eCalcMode.nCalcM2 '20180926 S

        ' Preset so that closing before any result is reported as a user cancel.
        pErrorCode = "999"
        pErrorCmmt = "User Canceled!!"
        ReDim pInputData(PixelNumber - 1) '20180926 S
        ReDim pInputDatax(PixelNumber - 1)
        ReDim pInputDatay(PixelNumber - 1)

        ReDim pMainData(PixelNumber - 1)
        For p As Integer = 0 To PixelNumber - 1
            pMainData(p).Initialize()
        Next

        ' Any ini failure closes the form. A 001 failure has already shown its own message; every
        ' other failure becomes 002.
        If Not initDatafromFile() Then
            If pErrorCode <> "001" Then
                pErrorCode = "002"
                pErrorCmmt = "DC_UNI_ADJ2.ini Read Error!!"
            End If
            pMainStatus = eMainStatus.nERROR
            MsgBox(pErrorCode & ":" & pErrorCmmt, MsgBoxStyle.Critical)
            Me.Close()
            Exit Sub
        End If
        ' Always nCL200 at this point; no switch selects the other reader.
        pMesSel = eMeasSel.nCL200
        pCalibmode = False

        ' Without arguments the tool refuses to run. /W must be the whole line. Otherwise the line
        ' is upper-cased and split on spaces, so switches are case-insensitive and unknown tokens
        ' are ignored.
        Dim tmp As String = Command()
        If tmp <> "" Then
            If tmp.ToUpper = "/W" Then
                pAutoWhite = True
            Else
                Dim s() As String = tmp.ToUpper.Split(" "c)


                For Each v As String In s
                    If v = "/A" Then
                        pAutoMode = True
                        pMeasMode = eMeasMode.nAuto
                    ElseIf v = "/M" Then
                        pAutoMode = False
                        pMeasMode = eMeasMode.nManual
                    ElseIf v = "/4K" Then
                        p4Kmode = True

                        ' Doubles the Pix values just read from the ini. Each /4K token doubles
                        ' them again.
                        For p As Integer = 0 To pMainData.Length - 1
                            pMainData(p).Pix = pMainData(p).Pix * 2
                        Next


                    ElseIf v = "/CL1" Then
                        pOneCL200 = True
                        For p As Integer = 0 To PixelNumber - 1
                            pMainData(p).coef(0) = 1
                            pMainData(p).coef(1) = 1
                            pMainData(p).coef(2) = 1
                        Next
                    ElseIf v = "/" & chrRGBMode(eRGBMode.nGBR) Then
                        pRGBMode = eRGBMode.nGBR
                    ElseIf v = "/" & chrRGBMode(eRGBMode.nGRB) Then
                        pRGBMode = eRGBMode.nGRB
                    ElseIf v.StartsWith("/IP=") Then
                        ' Mid(v, 5) takes everything after /IP=, upper-cased like the rest of the
                        ' token.
                        pIPAddress = Mid(v, 5)
                    ElseIf v = "/CAL1" Then '20180926 S
                        pCalcMode = eCalcMode.nCalcM1
                    ElseIf v = "/CALIB" Then
                        pCalibmode = True
                    End If
                Next
            End If
        Else
            MsgBox("Stand alone running is invalid in Service Mode", MsgBoxStyle.Information)
            Me.Close()
            Exit Sub
        End If


        ' Auto mode combined with calibration mode is rejected by closing at once.
        If pAutoMode And pCalibmode Then
            Me.Close()
            Exit Sub
        End If


        ' /W selects the white pattern, retrying once, then closes. FormClosing reports nOK or
        ' nERROR accordingly.
        If pAutoWhite Then
            If Not cmdUNC_TEST_PAT_SEL(eCol.nW) Then
                waitloop(2)
                If Not cmdUNC_TEST_PAT_SEL(eCol.nW) Then
                    pMainStatus = eMainStatus.nERROR
                    Me.Close()
                    Exit Sub
                End If
            End If
            'WHITEPATTERN
            pMainStatus = eMainStatus.nOK
            Me.Close()
            Exit Sub

        End If

        ' Three channels by 2048 pixels, or 4096 in 4K mode. This must come after the switch
        ' parsing.
        ReDim pCSVData(2, CInt(IIf(p4Kmode, 4095, 2047)))
        clearData()
        formUpdate(eMainStatus.nIDLE)
    End Sub

    ''' <summary>
    ''' In auto mode the handlers are called directly and chained by status: measurement must end in
    ''' nMEAS and saving in nOK before the form closes itself. On any failure the form stays open
    ''' showing the error.
    ''' </summary>
    Private Sub formMain_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If pAutoMode Then
            btMEAS_Click(Nothing, Nothing)
            If pMainStatus <> eMainStatus.nMEAS Then
                Exit Sub
            End If

            btSAVE_Click(Nothing, Nothing)
            If pMainStatus <> eMainStatus.nOK Then
                Exit Sub
            End If

            Me.Close()
        End If

    End Sub


#End Region

#Region "FUNCTION"

    ''' <summary>
    ''' Resets every position's readings to 0 and its gains, normals and ratios to 1, and sets every
    ''' pixel gain to 1. Pix, CL200, coef and colorcoef are kept. pMainData must be initialised and
    ''' pCSVData sized before this runs.
    ''' </summary>
    Public Sub clearData()
        Dim p As Integer
        Dim t As Integer

        For p = 0 To pMainData.Length - 1
            pMainData(p).measEnd = False
            For t = 0 To 2
                pMainData(p).orgbrt(t) = 0
                pMainData(p).gain(t) = 1
                pMainData(p).normal(t) = 1
                pMainData(p).normalRatio(t) = 1
            Next

            For t = 0 To 3
                pMainData(p).brt(t) = 0
                pMainData(p).xy_x(t) = 0
                pMainData(p).xy_y(t) = 0
            Next

        Next

        For p = 0 To UBound(pCSVData, 2)
            For t = 0 To 2
                pCSVData(t, p) = 1
            Next
        Next


        ' Only rows 0 to 6 are touched: row 0 shows each position's Pix and rows 1 to 6 are
        ' blanked.
        For t = 0 To 6
            For p = 0 To PixelNumber - 1
                With DataGridView1
                    If t = 0 Then
                        .Item(p, t).Value = pMainData(p).Pix.ToString
                    Else
                        .Item(p, t).Value = ""
                    End If
                End With

            Next
        Next

    End Sub

    ''' <summary>
    ''' Stores the new status, then sets buttons and labels for it. cmmt_ is the elapsed time shown
    ''' in the finished and complete messages.
    ''' </summary>
    Public Sub formUpdate(mode As eMainStatus, Optional cmmt_ As String = "")
        pMainStatus = mode

        Select Case pMainStatus
            Case eMainStatus.nNONE
                btCALIB.Enabled = False
                btMEAS.Enabled = False
                btSAVE.Enabled = False
                lbAUTO.Text = ""
                lbINFO.Text = ""
                lbMODE.Text = ""
                lbPORT.Text = ""
                lbSTATUS.Text = ""
                initGrid()

            Case eMainStatus.nERROR
                btCALIB.Enabled = False
                ' In auto mode the user gets no Measure or Save. After an error in manual mode
                ' both stay available for another try, and Exit is re-enabled in every mode.
                btMEAS.Enabled = Not pAutoMode ' 2.0.0.0
                btSAVE.Enabled = Not pAutoMode ' 2.0.0.0
                btEXIT.Enabled = True
                lbINFO.Text = "ERR:" & pErrorCmmt
                lbSTATUS.Text = "ERR:" & pErrorCode

            Case eMainStatus.nIDLE
                btCALIB.Enabled = pCalibmode
                btMEAS.Enabled = Not pAutoMode
                btSAVE.Enabled = False
                btEXIT.Enabled = True
                lbINFO.Text = ""
                lbSTATUS.Text = ""
                lbAUTO.Text = CStr(IIf(pMeasMode = eMeasMode.nAuto, "AUTO", "MANUAL"))
                ' The mode label shows 4K or 2K plus the channel order, or nothing for the order
                ' while it is still nINIT.
                lbMODE.Text = CStr(IIf(p4Kmode, "4K", "2K") & " " & If(pRGBMode = eRGBMode.nINIT, "", chrRGBMode(pRGBMode)))
                lbPORT.Text = pIPAddress

            Case eMainStatus.nMEAS
                btCALIB.Enabled = False
                btMEAS.Enabled = Not pAutoMode
                btSAVE.Enabled = Not pAutoMode
                ' In auto mode Exit is off in nMEAS, nRUN and nOK, so only an error or idle state
                ' lets the user close during the unattended chain.
                btEXIT.Enabled = Not pAutoMode
                lbINFO.Text = "MEASUREMENT FINISH!!(" & cmmt_ & " sec)"

            Case eMainStatus.nRUN
                btCALIB.Enabled = False
                btMEAS.Enabled = False
                btSAVE.Enabled = False
                btEXIT.Enabled = Not pAutoMode
                lbINFO.Text = ""
                lbSTATUS.Text = ""

            Case eMainStatus.nOK
                btCALIB.Enabled = False
                btMEAS.Enabled = Not pAutoMode
                btSAVE.Enabled = Not pAutoMode
                btEXIT.Enabled = Not pAutoMode
                lbINFO.Text = "COMPLETE!!(" & cmmt_ & " sec)"
                lbSTATUS.Text = "OK"
        End Select
        ' Calibration mode overrides every state: Measure and Save stay off while pCalibmode is
        ' set.
        If pCalibmode Then
            btMEAS.Enabled = False
            btSAVE.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid as a read-only table with one column per position. The row count comes
    ''' from PixelNumber but the headers come from a fixed list of 13, so the two must match.
    ''' </summary>
    Public Sub initGrid()
        Dim cellStyle1 As DataGridViewCellStyle
        Dim cellStyle2 As DataGridViewCellStyle
        Dim I As Integer
        Dim COL As DataGridViewTextBoxColumn
        Dim str() As String

        With DataGridView1
            .AutoGenerateColumns = False

            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .BackgroundColor = SystemColors.Control
            .MultiSelect = False
            .ReadOnly = True
            .ScrollBars = ScrollBars.Vertical
            .SelectionMode = DataGridViewSelectionMode.CellSelect
            .TabStop = False
            .TabIndex = 0

            .RowTemplate.Height = 15

            cellStyle1 = New DataGridViewCellStyle()
            cellStyle1.Alignment = DataGridViewContentAlignment.MiddleCenter
            cellStyle1.BackColor = SystemColors.Control
            cellStyle1.Font = New Font("MS UI Gothic", 10.5!, FontStyle.Regular, GraphicsUnit.Point, CType(128, Byte))
            cellStyle1.ForeColor = SystemColors.WindowText
            cellStyle1.SelectionBackColor = SystemColors.Highlight
            cellStyle1.SelectionForeColor = SystemColors.HighlightText
            cellStyle1.WrapMode = DataGridViewTriState.[True]

            cellStyle2 = New DataGridViewCellStyle()
            cellStyle2.Alignment = DataGridViewContentAlignment.MiddleCenter
            cellStyle2.BackColor = Color.White
            cellStyle2.Font = New Font("MS UI Gothic", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(128, Byte))
            cellStyle2.ForeColor = SystemColors.WindowText
            cellStyle2.SelectionBackColor = cellStyle2.BackColor
            cellStyle2.SelectionForeColor = cellStyle2.ForeColor
            cellStyle2.WrapMode = DataGridViewTriState.[True]

            .RowHeadersVisible = True
            .RowHeadersWidth = 90
            .RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing

            .RowTemplate.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .RowTemplate.Resizable = DataGridViewTriState.[False]

            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .ColumnHeadersDefaultCellStyle = cellStyle1
            .ColumnHeadersHeight = 26
            .DefaultCellStyle = cellStyle2
            .Columns.Clear()

            For I = 0 To 12
                COL = New DataGridViewTextBoxColumn
                COL.Name = "Column" & I.ToString
                COL.HeaderText = I.ToString
                COL.AutoSizeMode = DataGridViewAutoSizeColumnMode.None ' 20170727 2.0.0.3
                COL.Resizable = DataGridViewTriState.[False]
                COL.SortMode = DataGridViewColumnSortMode.NotSortable
                COL.Width = 60
                COL.ReadOnly = True
                .Columns.Add(COL)
            Next

            str = New String() {"PIXEL", "x R", "y R", "Brt R", "x G", "y G", "Brt G", "x B", "y B", "Brt B", "Gain R", "Gain G", "Gain B"}

            '0 PIXEL
            '1 x R
            '2 y R
            '3 Brt R
            '4 x G
            '5 y G
            '6 Brt G
            '7 x B
            '8 y B
            '9 Brt B
            '10 Gain R
            '11 Gain G
            '12 Gain B

            .Rows.Clear()
            .Rows.Add(PixelNumber)
            For I = 0 To 12
                .Rows(I).HeaderCell.Value = str(I)
            Next
        End With

    End Sub

    ''' <summary>
    ''' Reads the ini file from the program directory. Every file path is required and a missing one
    ''' returns False. LAN, PORT, AverageNum and LimitGain fall back to defaults, and RGB_MODE may
    ''' be absent. Any exception, such as a non-numeric value, also returns False.
    ''' </summary>
    Public Function initDatafromFile() As Boolean
        Dim i As Integer
        Dim w As String

        Try

            'アプリケーション実行PC
            Dim execDriveName As String = My.Application.Info.DirectoryPath
            Dim my_ini As String = execDriveName & "\" & MyIniFile

            pEND_CSV = ChangePath(GetMyIniParam(my_ini, "File", "END.csv"))
            ' CHR_ERROR is the value treated as a failed read. Only this failure sets "001" and
            ' shows its own message.
            If pEND_CSV = CHR_ERROR Then
                pErrorCode = "001"
                pErrorCmmt = "END.csv Setting Error!!"
                MsgBox(pErrorCode & ":" & pErrorCmmt, MsgBoxStyle.Critical)
                Return False
            End If

            pSetting_ini = ChangePath(GetMyIniParam(my_ini, "File", "Setting.ini"))
            If pSetting_ini = CHR_ERROR Then
                Return False
            End If
            ' Setting.ini is read as soon as its path is known, before the remaining paths.
            If Not iniSettingfromFile() Then
                Return False
            End If

            pLog = ChangePath(GetMyIniParam(my_ini, "File", "LOG_File"))
            If pLog = CHR_ERROR Then
                Return False
            End If

            pOUT_CSV = ChangePath(GetMyIniParam(my_ini, "File", "CSV_File"))
            If pOUT_CSV = CHR_ERROR Then
                Return False
            End If
            pOUT_LUT_SCC = ChangePath(GetMyIniParam(my_ini, "File", "SCC_File"))
            If pOUT_LUT_SCC = CHR_ERROR Then
                Return False
            End If
            '20170531
            pOUT_FlipCSV = ChangePath(GetMyIniParam(my_ini, "File", "Flip_CSV_File"))
            If pOUT_FlipCSV = CHR_ERROR Then
                Return False
            End If
            pOUT_FlipLUT_SCC = ChangePath(GetMyIniParam(my_ini, "File", "Flip_SCC_File"))
            If pOUT_FlipLUT_SCC = CHR_ERROR Then
                Return False
            End If
            '20170531 End
            pCalibFile = ChangePath(GetMyIniParam(my_ini, "File", "Calib_File"))
            If pCalibFile = CHR_ERROR Then
                Return False
            End If
            ' LAN and PORT are optional; missing entries get fixed defaults. A non-numeric PORT
            ' throws and fails the whole read.
            pIPAddress = GetMyIniParam(my_ini, "Param", "LAN")
            If pIPAddress = CHR_ERROR Then
                pIPAddress = "192.168.10.10"
            End If
            '
            w = GetMyIniParam(my_ini, "Param", "PORT")
            If w = CHR_ERROR Then
                w = "43728"
            End If
            pLan_Port = CInt(w)

            'AverageNum
            w = GetMyIniParam(my_ini, "Param", "AverageNum")
            If w = CHR_ERROR Then
                w = "3" ' 20180200
            End If
            pAveNum = CInt(w)

            'LimitGain
            w = GetMyIniParam(my_ini, "Param", "LimitGain")
            If w = CHR_ERROR Then
                w = "0.8"  ' 20180200
            End If
            pLimiGain = CSng(w)

            ' No match leaves nINIT. /GBR or /GRB can still set the order later; otherwise saving
            ' fails.
            pRGBMode = eRGBMode.nINIT
            w = GetMyIniParam(my_ini, "Param", "RGB_MODE")
            For i = 0 To chrRGBMode.Length - 1
                If w = chrRGBMode(i) Then
                    pRGBMode = CType(i, eRGBMode)
                    Exit For
                End If
            Next

            ' Keys P1, P2 and so on from the Pixel section. The count must equal the thirteen
            ' positions or the read fails.
            Dim s() As String = GetMyIniKeyNum(my_ini, "Pixel", "P", 1)
            If s(0) = CHR_ERROR Then
                Return False
            End If
            If pMainData.Length <> s.Length Then
                'パラメータ数が異なっている
                Return False
            End If
            For i = 0 To s.Length - 1
                pMainData(i).Pix = CInt(s(i))
            Next

            ' Each position's instrument ID, under the same count rule.
            s = GetMyIniKeyNum(my_ini, "CL200_ID", "P", 1)
            If s(0) = CHR_ERROR Then
                Return False
            End If
            If pMainData.Length <> s.Length Then
                'パラメータ数が異なっている
                Return False
            End If
            For i = 0 To s.Length - 1
                pMainData(i).CL200 = CInt(s(i))
            Next

            '20180926 S
            For i = 0 To 12
                ' Every coefficient starts at 1, so brt equals orgbrt for red, green and blue
                ' unless calibration changes coef.
                pMainData(i).coef(0) = 1
                pMainData(i).coef(1) = 1
                pMainData(i).coef(2) = 1
            Next
            '20180926 E
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads the two communication port settings from Setting.ini. Both are required.
    ''' </summary>
    Public Function iniSettingfromFile() As Boolean
        Try
            pCL200_Port = GetMyIniParam(pSetting_ini, "COMM", "T10/CL200")
            If pCL200_Port = CHR_ERROR Then
                Return False
            End If
            pPLC_Port = GetMyIniParam(pSetting_ini, "COMM", "PLC")
            If pPLC_Port = CHR_ERROR Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds two CSV texts, one row per pixel with the gains in the pRGBMode channel order. The
    ''' second is mirrored: row P holds pixel Pixel − P, so with 2048 columns its row 0 holds pixel
    ''' 2047. Both files are overwritten.
    ''' </summary>
    Public Function genCSV() As Boolean

        Try
            Dim Pixel As Integer
            Dim P As Integer
            Dim RGB As String
            Dim RGBF As String

            ' Here Pixel is the last column index, not the count, which is why Pixel − P mirrors
            ' P.
            Pixel = UBound(pCSVData, 2)
            ' Without a channel order (no RGB_MODE, /GBR or /GRB) no gain can be written.
            If pRGBMode = eRGBMode.nINIT Then Throw New Exception("No RGB_MODE")

            RGB = "Pixcel,Gain,," & vbCrLf & ",G,B,R" & vbCrLf

            RGBF = "Pixcel,Gain,," & vbCrLf & ",G,B,R" & vbCrLf

            For P = 0 To UBound(pCSVData, 2)
                RGB = RGB & P.ToString & ","
                RGBF = RGBF & P.ToString & ","
                ' nGRB writes green, red, blue and nGBR writes green, blue, red, each with four
                ' decimals.
                If pRGBMode = eRGBMode.nGRB Then
                    RGB = RGB & pCSVData(1, P).ToString("0.0000") & ","
                    RGB = RGB & pCSVData(0, P).ToString("0.0000") & ","
                    RGB = RGB & pCSVData(2, P).ToString("0.0000")
                    RGBF = RGBF & pCSVData(1, Pixel - P).ToString("0.0000") & ","
                    RGBF = RGBF & pCSVData(0, Pixel - P).ToString("0.0000") & ","
                    RGBF = RGBF & pCSVData(2, Pixel - P).ToString("0.0000")

                ElseIf pRGBMode = eRGBMode.nGBR Then
                    RGB = RGB & pCSVData(1, P).ToString("0.0000") & ","
                    RGB = RGB & pCSVData(2, P).ToString("0.0000") & ","
                    RGB = RGB & pCSVData(0, P).ToString("0.0000")
                    RGBF = RGBF & pCSVData(1, Pixel - P).ToString("0.0000") & ","
                    RGBF = RGBF & pCSVData(2, Pixel - P).ToString("0.0000") & ","
                    RGBF = RGBF & pCSVData(0, Pixel - P).ToString("0.0000")

                End If
                RGB = RGB & vbCrLf
                RGBF = RGBF & vbCrLf
            Next

            My.Computer.FileSystem.WriteAllText(pOUT_CSV, RGB, False)
            My.Computer.FileSystem.WriteAllText(pOUT_FlipCSV, RGBF, False)
            Return True
        Catch ex As Exception
            pErrorCode = "007"
            pErrorCmmt = "genCSV Except.:" & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the same gains as 16-bit little-endian words in three planes of Pixel words, one
    ''' plane per channel in pRGBMode order, plus a mirrored file. btSAVE_Click runs genCSV first,
    ''' which rejects nINIT.
    ''' </summary>
    Public Function genBIN() As Boolean
        Try
            Dim P As Integer
            Dim rval As Long
            Dim fval As Long
            Dim Pixel As Integer


            ' Here Pixel is the column count, so the mirrored index is Pixel − 1 − P.
            Pixel = UBound(pCSVData, 2) + 1

            Dim data(Pixel * 3 * 2 - 1) As Byte
            Dim dataf(Pixel * 3 * 2 - 1) As Byte

            For P = 0 To Pixel - 1
                If pRGBMode = eRGBMode.nGRB Then
                    ' Gains are scaled by 32768 and masked to their top 12 bits. Example: 0.9
                    ' gives 29491 (&H7333), masked to &H7330 and stored as &H30 then &H73. A gain
                    ' of 1 gives &H8000.
                    rval = CLng(pCSVData(1, P) * 32768) And &HFFF0
                    data(P * 2) = CByte(rval And &HFF)
                    data(P * 2 + 1) = CByte((rval \ &H100) And &HFF)

                    rval = CLng(pCSVData(0, P) * 32768) And &HFFF0
                    ' The second plane starts at byte Pixel × 2 and the third at byte Pixel × 4.
                    data(Pixel * 2 + P * 2) = CByte(rval And &HFF)
                    data(Pixel * 2 + P * 2 + 1) = CByte((rval \ &H100) And &HFF)

                    rval = CLng(pCSVData(2, P) * 32768) And &HFFF0
                    data(Pixel * 4 + P * 2) = CByte(rval And &HFF)
                    data(Pixel * 4 + P * 2 + 1) = CByte((rval \ &H100) And &HFF)
                    fval = CLng(pCSVData(1, Pixel - 1 - P) * 32768) And &HFFF0
                    dataf(P * 2) = CByte(fval And &HFF)
                    dataf(P * 2 + 1) = CByte((fval \ &H100) And &HFF)

                    fval = CLng(pCSVData(0, Pixel - 1 - P) * 32768) And &HFFF0
                    dataf(Pixel * 2 + P * 2) = CByte(fval And &HFF)
                    dataf(Pixel * 2 + P * 2 + 1) = CByte((fval \ &H100) And &HFF)

                    fval = CLng(pCSVData(2, Pixel - 1 - P) * 32768) And &HFFF0
                    dataf(Pixel * 4 + P * 2) = CByte(fval And &HFF)
                    dataf(Pixel * 4 + P * 2 + 1) = CByte((fval \ &H100) And &HFF)

                ElseIf pRGBMode = eRGBMode.nGBR Then
                    rval = CLng(pCSVData(1, P) * 32768) And &HFFF0
                    data(P * 2) = CByte(rval And &HFF)
                    data(P * 2 + 1) = CByte((rval \ &H100) And &HFF)

                    rval = CLng(pCSVData(2, P) * 32768) And &HFFF0
                    data(Pixel * 2 + P * 2) = CByte(rval And &HFF)
                    data(Pixel * 2 + P * 2 + 1) = CByte((rval \ &H100) And &HFF)

                    rval = CLng(pCSVData(0, P) * 32768) And &HFFF0
                    data(Pixel * 4 + P * 2) = CByte(rval And &HFF)
                    data(Pixel * 4 + P * 2 + 1) = CByte((rval \ &H100) And &HFF)

                    fval = CLng(pCSVData(1, Pixel - 1 - P) * 32768) And &HFFF0
                    dataf(P * 2) = CByte(fval And &HFF)
                    dataf(P * 2 + 1) = CByte((fval \ &H100) And &HFF)
                    fval = CLng(pCSVData(2, Pixel - 1 - P) * 32768) And &HFFF0
                    dataf(Pixel * 2 + P * 2) = CByte(fval And &HFF)
                    dataf(Pixel * 2 + P * 2 + 1) = CByte((fval \ &H100) And &HFF)

                    fval = CLng(pCSVData(0, Pixel - 1 - P) * 32768) And &HFFF0
                    dataf(Pixel * 4 + P * 2) = CByte(fval And &HFF)
                    dataf(Pixel * 4 + P * 2 + 1) = CByte((fval \ &H100) And &HFF)
                End If
            Next

            My.Computer.FileSystem.WriteAllBytes(pOUT_LUT_SCC, data, False)
            My.Computer.FileSystem.WriteAllBytes(pOUT_FlipLUT_SCC, dataf, False)
            Return True
        Catch ex As Exception
            pErrorCode = "008"
            pErrorCmmt = "genBIN Except.:" & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every position's raw readings and derived values to the log as comma-separated rows,
    ''' replacing the previous log. Any exception is caught and dropped, so logging never interrupts
    ''' the caller.
    ''' </summary>
    Public Sub logtoFile()
        Dim ColorName() As Object = {"R", "G", "B", "W"}
        Dim w As String
        Dim p As Integer
        Dim t As Integer
        Dim s As Integer
        Dim q As Integer

        Try
            w = "SaveTime=" & Now.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf

            w = w & "Pixel,"
            For p = 0 To PixelNumber - 1
                w = w & pMainData(p).Pix.ToString & ","
            Next
            w = w & vbCrLf

            ' Covers red, green, blue and white for x, y and raw brightness. The later blocks
            ' cover only the three channels.
            For t = 0 To 3
                w = w & "measure_x" & ColorName(t) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).xy_x(t).ToString & ","
                Next
                w = w & vbCrLf
                w = w & "measure_y" & ColorName(t) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).xy_y(t).ToString & ","
                Next
                w = w & vbCrLf
                w = w & "measure_brt" & ColorName(t) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).orgbrt(t).ToString & ","
                Next
                w = w & vbCrLf
            Next

            For s = 0 To 2
                w = w & "brt_coef" & ColorName(s) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).coef(s).ToString & ","
                Next
                w = w & vbCrLf
            Next

            For q = 0 To 2
                w = w & "color_coef" & ColorName(q) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).colorcoef(q).ToString & ","
                Next
                w = w & vbCrLf
            Next

            For s = 0 To 2
                w = w & "brt" & ColorName(s) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).brt(s).ToString & ","
                Next
                w = w & vbCrLf
            Next

            For s = 0 To 2
                w = w & "normal" & ColorName(s) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).normal(s).ToString("0.0000") & ","
                Next
                w = w & vbCrLf
            Next

            For s = 0 To 2
                w = w & "normalR_" & ColorName(s) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).normalRatio(s).ToString("0.0000") & ","
                Next
                w = w & vbCrLf
            Next

            For s = 0 To 2
                w = w & "gain" & ColorName(s) & ","
                For p = 0 To PixelNumber - 1
                    w = w & pMainData(p).gain(s).ToString("0.0000") & ","
                Next
                w = w & vbCrLf
            Next

            My.Computer.FileSystem.WriteAllText(pLog, w, False)


        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Runs the whole irohosei calculation and returns red's luminance share from the shared field
    ''' it writes. Gratio and Bratio repeat the same calculation for green and blue, so btMEAS_Click
    ''' runs it three times per position.
    ''' </summary>
    Public Function Rratio(ByVal Rsx As Double, ByVal Rsy As Double, ByVal Gsx As Double, ByVal Gsy As Double, ByVal Bsx As Double, ByVal Bsy As Double, ByVal Wsx As Double, ByVal Wsy As Double, ByVal Wtargetsx As Double, ByVal Wtargetsy As Double) As Double
        Dim RLYratio As Double
        Dim GLYratio As Double
        Dim BLYratio As Double

        irohosei(Rsx, Rsy, Gsx, Gsy, Bsx, Bsy, Wsx, Wsy, Wtargetsx, Wtargetsy, RLYratio, GLYratio, BLYratio)
        Return RLYratio2
    End Function
    ''' <summary>
    ''' Same calculation as Rratio; returns green's share.
    ''' </summary>
    Public Function Gratio(ByVal Rsx As Double, ByVal Rsy As Double, ByVal Gsx As Double, ByVal Gsy As Double, ByVal Bsx As Double, ByVal Bsy As Double, ByVal Wsx As Double, ByVal Wsy As Double, ByVal Wtargetsx As Double, ByVal Wtargetsy As Double) As Double
        Dim RLYratio As Double
        Dim GLYratio As Double
        Dim BLYratio As Double

        irohosei(Rsx, Rsy, Gsx, Gsy, Bsx, Bsy, Wsx, Wsy, Wtargetsx, Wtargetsy, RLYratio, GLYratio, BLYratio)
        Return GLYratio2
    End Function
    ''' <summary>
    ''' Same calculation as Rratio; returns blue's share.
    ''' </summary>
    Public Function Bratio(ByVal Rsx As Double, ByVal Rsy As Double, ByVal Gsx As Double, ByVal Gsy As Double, ByVal Bsx As Double, ByVal Bsy As Double, ByVal Wsx As Double, ByVal Wsy As Double, ByVal Wtargetsx As Double, ByVal Wtargetsy As Double) As Double
        Dim RLYratio As Double
        Dim GLYratio As Double
        Dim BLYratio As Double

        irohosei(Rsx, Rsy, Gsx, Gsy, Bsx, Bsy, Wsx, Wsy, Wtargetsx, Wtargetsy, RLYratio, GLYratio, BLYratio)
        Return BLYratio2
    End Function
    ''' <summary>
    ''' Finds luminance shares for three primaries so that their mix lands on a white point, in two
    ''' passes. Pass 1 starts from fixed luminances, intersects the line from their mix through W
    ''' with each side of the RGB triangle and splits luminance by the lever rule. Pass 2 repeats
    ''' this from pass 1's result toward the target. The shares go to RLYratio2, GLYratio2 and
    ''' BLYratio2.
    ''' </summary>
    Public Sub irohosei(ByVal Rsx As Double, ByVal Rsy As Double, ByVal Gsx As Double, ByVal Gsy As Double, ByVal Bsx As Double, ByVal Bsy As Double, ByVal Wsx As Double, ByVal Wsy As Double, ByVal Wtargetsx As Double, ByVal Wtargetsy As Double, ByVal RLYratio As Double, ByVal GLYratio As Double, ByVal BLYratio As Double)
        Dim RY1 As Double
        Dim GY1 As Double
        Dim BY1 As Double

        Dim RX1, RZ1, GX1, GZ1, BX1, BZ1 As Double
        Dim mixx1, mixy1, mixLum1 As Double
        Dim Wa1, Wb1 As Double
        Dim RGa1, RGb1, RGx1, RGy1 As Double
        Dim GBa1, GBb1, GBx1, GBy1 As Double
        Dim BRa1, BRb1, BRx1, BRy1 As Double
        Dim flagRG1, flagGB1, flagBR1 As Integer
        Dim RGtR_X1, RGtR_Y1, RGtR_Z1, RGtG_X1, RGtG_Y1, RGtG_Z1 As Double
        Dim GBtG_X1, GBtG_Y1, GBtG_Z1, GBtB_X1, GBtB_Y1, GBtB_Z1 As Double
        Dim BRtB_X1, BRtB_Y1, BRtB_Z1, BRtR_X1, BRtR_Y1, BRtR_Z1 As Double
        Dim RGR_X1, RGR_Y1, RGR_Z1, RGG_X1, RGG_Y1, RGG_Z1 As Double
        Dim GBG_X1, GBG_Y1, GBG_Z1, GBB_X1, GBB_Y1, GBB_Z1 As Double
        Dim BRB_X1, BRB_Y1, BRB_Z1, BRR_X1, BRR_Y1, BRR_Z1 As Double
        Dim RGsumX1, RGsumY1, RGsumZ1, GBsumX1, GBsumY1, GBsumZ1, BRsumX1, BRsumY1, BRsumZ1 As Double
        Dim dist1a, dist1b, dist1c As Double
        Dim RGpX1, RGpY1, RGpZ1, GBpX1, GBpY1, GBpZ1, BRpX1, BRpY1, BRpZ1 As Double
        Dim outRLum1, outRx1, outRy1, outGLum1, outGx1, outGy1, outBLum1, outBx1, outBy1 As Double
        Dim calcx1, calcy1, calcLum1 As Double

        Dim Rsx2, Rsy2, RX2, RY2, RZ2 As Double
        Dim Gsx2, Gsy2, GX2, GY2, GZ2 As Double
        Dim Bsx2, Bsy2, BX2, BY2, BZ2 As Double
        Dim mixx2, mixy2, mixLum2, tgtx, tgty As Double
        Dim Wa2, Wb2 As Double
        Dim RGa2, RGb2, RGx2, RGy2 As Double
        Dim GBa2, GBb2, GBx2, GBy2 As Double
        Dim BRa2, BRb2, BRx2, BRy2 As Double
        Dim flagRG2, flagGB2, flagBR2 As Integer
        Dim RGtR_X2, RGtR_Y2, RGtR_Z2, RGtG_X2, RGtG_Y2, RGtG_Z2 As Double
        Dim GBtG_X2, GBtG_Y2, GBtG_Z2, GBtB_X2, GBtB_Y2, GBtB_Z2 As Double
        Dim BRtB_X2, BRtB_Y2, BRtB_Z2, BRtR_X2, BRtR_Y2, BRtR_Z2 As Double
        Dim RGsumX2, RGsumY2, RGsumZ2, GBsumX2, GBsumY2, GBsumZ2, BRsumX2, BRsumY2, BRsumZ2 As Double
        Dim dist2a, dist2b, dist2c As Double
        Dim RGpX2, RGpY2, RGpZ2, GBpX2, GBpY2, GBpZ2, BRpX2, BRpY2, BRpZ2 As Double
        Dim outRLum2, outRx2, outRy2, outGLum2, outGx2 As Double
        Dim outGy2 As Single
        Dim outBLum2, outBx2, outBy2 As Double
        Dim calcx2, calcy2, calcLum2 As Double

        ' Fixed starting luminances for red, green and blue in pass 1.
        RY1 = 300
        GY1 = 600
        BY1 = 100

        flagRG1 = 1
        flagGB1 = 1
        flagBR1 = 1
        flagRG2 = 1
        flagGB2 = 1
        flagBR2 = 1

        ' Converts xy and luminance to XYZ: X = x·Y/y and Z = Y/y − X − Y. Example: x 0.64, y 0.33
        ' and Y 300 give X ≈ 581.8 and Z ≈ 27.3.
        RX1 = Rsx * RY1 / Rsy
        RZ1 = RY1 / Rsy - RX1 - RY1
        GX1 = Gsx * GY1 / Gsy
        GZ1 = GY1 / Gsy - GX1 - GY1
        BX1 = Bsx * BY1 / Bsy
        BZ1 = BY1 / Bsy - BX1 - BY1

        ' Chromaticity of the summed XYZ of the three primaries.
        mixx1 = (Rsx * RY1 / Rsy + Gsx * GY1 / Gsy + Bsx * BY1 / Bsy) / (RY1 / Rsy + GY1 / Gsy + BY1 / Bsy)
        mixy1 = (RY1 + GY1 + BY1) / (RY1 / Rsy + GY1 / Gsy + BY1 / Bsy)
        mixLum1 = RY1 + GY1 + BY1

        ' Wa1 and Wb1 are the slope and intercept of the line through the mix and W. When the mix
        ' already has W's x the line is vertical, and the branches below use x = Wsx instead.
        If mixx1 <> Wsx Then
            Wa1 = (mixy1 - Wsy) / (mixx1 - Wsx)
            Wb1 = mixy1 - Wa1 * mixx1
        End If

        ' Intersection of that line with the red–green side, using the side's own slope and
        ' intercept unless the side is vertical, in which case x = Rsx. If the lines are parallel
        ' the point stays at 0.
        If Wa1 <> (Gsy - Rsy) / (Gsx - Rsx) Then
            If Gsx <> Rsx Then
                RGa1 = (Gsy - Rsy) / (Gsx - Rsx)
                RGb1 = Rsy - RGa1 * Rsx
                If mixx1 <> Wsx Then
                    RGx1 = -(RGb1 - Wb1) / (RGa1 - Wa1)
                Else
                    RGx1 = Wsx
                End If
                RGy1 = RGa1 * RGx1 + RGb1
            ElseIf mixx1 <> Wsx Then
                RGx1 = Rsx
                RGy1 = Wa1 * RGx1 + Wb1
            Else
                flagRG1 = 0
            End If
        Else
            flagRG1 = 0
        End If

        ' Same intersection for the green–blue side.
        If Wa1 <> (Bsy - Gsy) / (Bsx - Gsx) Then
            If Bsx <> Gsx Then
                GBa1 = (Bsy - Gsy) / (Bsx - Gsx)
                GBb1 = Gsy - GBa1 * Gsx
                If mixx1 <> Wsx Then
                    GBx1 = -(GBb1 - Wb1) / (GBa1 - Wa1)
                Else
                    GBx1 = Wsx
                End If
                GBy1 = GBa1 * GBx1 + GBb1
            ElseIf mixx1 <> Wsx Then
                GBx1 = Gsx
                GBy1 = Wa1 * GBx1 + Wb1
            Else
                flagGB1 = 0
            End If
        Else
            flagGB1 = 0
        End If

        ' Same intersection for the blue–red side.
        If Wa1 <> (Rsy - Bsy) / (Rsx - Bsx) Then 'RB
            If Rsx <> Bsx Then
                BRa1 = (Rsy - Bsy) / (Rsx - Bsx)
                BRb1 = Bsy - BRa1 * Bsx
                If mixx1 <> Wsx Then
                    BRx1 = -(BRb1 - Wb1) / (BRa1 - Wa1)
                Else
                    BRx1 = Wsx
                End If
                BRy1 = BRa1 * BRx1 + BRb1
            ElseIf mixx1 <> Wsx Then
                BRx1 = Bsx
                BRy1 = Wa1 * BRx1 + Wb1
            Else
                flagBR1 = 0
            End If
        Else
            flagBR1 = 0
        End If

        ' Lever rule on the red–green side. Red and green balance at the intersection when each
        ' one's X+Y+Z times its distance to that point is equal, so red needs green's X+Y+Z ×
        ' dist(G) / dist(R).
        RGtR_X1 = Rsx * (GX1 + GY1 + GZ1) * ((Gsx - RGx1) ^ 2 + (Gsy - RGy1) ^ 2) ^ 0.5 / ((Rsx - RGx1) ^ 2 + (Rsy - RGy1) ^ 2) ^ 0.5
        RGtR_Y1 = Rsy * (GX1 + GY1 + GZ1) * ((Gsx - RGx1) ^ 2 + (Gsy - RGy1) ^ 2) ^ 0.5 / ((Rsx - RGx1) ^ 2 + (Rsy - RGy1) ^ 2) ^ 0.5
        RGtR_Z1 = (GX1 + GY1 + GZ1) * ((Gsx - RGx1) ^ 2 + (Gsy - RGy1) ^ 2) ^ 0.5 / ((Rsx - RGx1) ^ 2 + (Rsy - RGy1) ^ 2) ^ 0.5 - RGtR_X1 - RGtR_Y1
        RGtG_X1 = Gsx * (RX1 + RY1 + RZ1) * ((Rsx - RGx1) ^ 2 + (Rsy - RGy1) ^ 2) ^ 0.5 / ((Gsx - RGx1) ^ 2 + (Gsy - RGy1) ^ 2) ^ 0.5
        RGtG_Y1 = Gsy * (RX1 + RY1 + RZ1) * ((Rsx - RGx1) ^ 2 + (Rsy - RGy1) ^ 2) ^ 0.5 / ((Gsx - RGx1) ^ 2 + (Gsy - RGy1) ^ 2) ^ 0.5
        RGtG_Z1 = (RX1 + RY1 + RZ1) * ((Rsx - RGx1) ^ 2 + (Rsy - RGy1) ^ 2) ^ 0.5 / ((Gsx - RGx1) ^ 2 + (Gsy - RGy1) ^ 2) ^ 0.5 - RGtG_X1 - RGtG_Y1

        ' Whichever primary would need more than it has keeps its full amount, and the other is
        ' scaled down to balance it, so neither exceeds its starting value.
        If RGtR_X1 > RX1 Then
            RGR_X1 = RX1
            RGR_Y1 = RY1
            RGR_Z1 = RZ1
            RGG_X1 = RGtG_X1
            RGG_Y1 = RGtG_Y1
            RGG_Z1 = RGtG_Z1
        Else
            RGR_X1 = RGtR_X1
            RGR_Y1 = RGtR_Y1
            RGR_Z1 = RGtR_Z1
            RGG_X1 = GX1
            RGG_Y1 = GY1
            RGG_Z1 = GZ1
        End If

        GBtG_X1 = Gsx * (BX1 + BY1 + BZ1) * ((Bsx - GBx1) ^ 2 + (Bsy - GBy1) ^ 2) ^ 0.5 / ((Gsx - GBx1) ^ 2 + (Gsy - GBy1) ^ 2) ^ 0.5
        GBtG_Y1 = Gsy * (BX1 + BY1 + BZ1) * ((Bsx - GBx1) ^ 2 + (Bsy - GBy1) ^ 2) ^ 0.5 / ((Gsx - GBx1) ^ 2 + (Gsy - GBy1) ^ 2) ^ 0.5
        GBtG_Z1 = (BX1 + BY1 + BZ1) * ((Bsx - GBx1) ^ 2 + (Bsy - GBy1) ^ 2) ^ 0.5 / ((Gsx - GBx1) ^ 2 + (Gsy - GBy1) ^ 2) ^ 0.5 - GBtG_X1 - GBtG_Y1
        GBtB_X1 = Bsx * (GX1 + GY1 + GZ1) * ((Gsx - GBx1) ^ 2 + (Gsy - GBy1) ^ 2) ^ 0.5 / ((Bsx - GBx1) ^ 2 + (Bsy - GBy1) ^ 2) ^ 0.5
        GBtB_Y1 = Bsy * (GX1 + GY1 + GZ1) * ((Gsx - GBx1) ^ 2 + (Gsy - GBy1) ^ 2) ^ 0.5 / ((Bsx - GBx1) ^ 2 + (Bsy - GBy1) ^ 2) ^ 0.5
        GBtB_Z1 = (GX1 + GY1 + GZ1) * ((Gsx - GBx1) ^ 2 + (Gsy - GBy1) ^ 2) ^ 0.5 / ((Bsx - GBx1) ^ 2 + (Bsy - GBy1) ^ 2) ^ 0.5 - GBtB_X1 - GBtB_Y1

        If GBtG_X1 > GX1 Then
            GBG_X1 = GX1
            GBG_Y1 = GY1
            GBG_Z1 = GZ1
            GBB_X1 = GBtB_X1
            GBB_Y1 = GBtB_Y1
            GBB_Z1 = GBtB_Z1
        Else
            GBG_X1 = GBtG_X1
            GBG_Y1 = GBtG_Y1
            GBG_Z1 = GBtG_Z1
            GBB_X1 = BX1
            GBB_Y1 = BY1
            GBB_Z1 = BZ1
        End If

        BRtB_X1 = Bsx * (RX1 + RY1 + RZ1) * ((Rsx - BRx1) ^ 2 + (Rsy - BRy1) ^ 2) ^ 0.5 / ((Bsx - BRx1) ^ 2 + (Bsy - BRy1) ^ 2) ^ 0.5
        BRtB_Y1 = Bsy * (RX1 + RY1 + RZ1) * ((Rsx - BRx1) ^ 2 + (Rsy - BRy1) ^ 2) ^ 0.5 / ((Bsx - BRx1) ^ 2 + (Bsy - BRy1) ^ 2) ^ 0.5
        BRtB_Z1 = (RX1 + RY1 + RZ1) * ((Rsx - BRx1) ^ 2 + (Rsy - BRy1) ^ 2) ^ 0.5 / ((Bsx - BRx1) ^ 2 + (Bsy - BRy1) ^ 2) ^ 0.5 - BRtB_X1 - BRtB_Y1
        BRtR_X1 = Rsx * (BX1 + BY1 + BZ1) * ((Bsx - BRx1) ^ 2 + (Bsy - BRy1) ^ 2) ^ 0.5 / ((Rsx - BRx1) ^ 2 + (Rsy - BRy1) ^ 2) ^ 0.5
        BRtR_Y1 = Rsy * (BX1 + BY1 + BZ1) * ((Bsx - BRx1) ^ 2 + (Bsy - BRy1) ^ 2) ^ 0.5 / ((Rsx - BRx1) ^ 2 + (Rsy - BRy1) ^ 2) ^ 0.5
        BRtR_Z1 = (BX1 + BY1 + BZ1) * ((Bsx - BRx1) ^ 2 + (Bsy - BRy1) ^ 2) ^ 0.5 / ((Rsx - BRx1) ^ 2 + (Rsy - BRy1) ^ 2) ^ 0.5 - BRtR_X1 - BRtR_Y1

        If BRtB_X1 > BX1 Then
            BRB_X1 = BX1
            BRB_Y1 = BY1
            BRB_Z1 = BZ1
            BRR_X1 = BRtR_X1
            BRR_Y1 = BRtR_Y1
            BRR_Z1 = BRtR_Z1
        Else
            BRB_X1 = BRtB_X1
            BRB_Y1 = BRtB_Y1
            BRB_Z1 = BRtB_Z1
            BRR_X1 = RX1
            BRR_Y1 = RY1
            BRR_Z1 = RZ1
        End If

        ' Each side's balanced pair, summed as XYZ, has its chromaticity at that side's
        ' intersection.
        RGsumX1 = RGR_X1 + RGG_X1
        RGsumY1 = RGR_Y1 + RGG_Y1
        RGsumZ1 = RGR_Z1 + RGG_Z1
        GBsumX1 = GBG_X1 + GBB_X1
        GBsumY1 = GBG_Y1 + GBB_Y1
        GBsumZ1 = GBG_Z1 + GBB_Z1
        BRsumX1 = BRB_X1 + BRR_X1
        BRsumY1 = BRB_Y1 + BRR_Y1
        BRsumZ1 = BRB_Z1 + BRR_Z1

        ' Picks the two sides the line crosses. An intersection outside its side's x range means
        ' that side is skipped, and the other two pairs are combined around W by the same lever
        ' rule. If several tests hold, the last block to run decides; if none holds, the outputs
        ' stay 0.
        If GBx1 > Gsx Or GBx1 <= Bsx Then
            dist1a = ((Wsx - BRx1) ^ 2 + (Wsy - BRy1) ^ 2) ^ 0.5
            dist1b = ((Wsx - RGx1) ^ 2 + (Wsy - RGy1) ^ 2) ^ 0.5
            RGpX1 = RGx1 * (BRsumX1 + BRsumY1 + BRsumZ1) * dist1a / dist1b
            RGpY1 = RGy1 * (BRsumX1 + BRsumY1 + BRsumZ1) * dist1a / dist1b
            RGpZ1 = (BRsumX1 + BRsumY1 + BRsumZ1) * dist1a / dist1b - RGpX1 - RGpY1
            BRpX1 = BRx1 * (RGsumX1 + RGsumY1 + RGsumZ1) * dist1b / dist1a
            BRpY1 = BRy1 * (RGsumX1 + RGsumY1 + RGsumZ1) * dist1b / dist1a
            BRpZ1 = (RGsumX1 + RGsumY1 + RGsumZ1) * dist1b / dist1a - BRpX1 - BRpY1
            If RGpX1 > RGsumX1 Then
                RGpX1 = RGsumX1
                RGpY1 = RGsumY1
                RGpZ1 = RGsumZ1
            Else
                BRpX1 = BRsumX1
                BRpY1 = BRsumY1
                BRpZ1 = BRsumZ1
            End If
            ' Each primary's output luminance is its Y in the chosen pairs, scaled by how much of
            ' each pair was kept.
            outRLum1 = RGR_Y1 * RGpY1 / RGsumY1 + BRR_Y1 * BRpY1 / BRsumY1
            outRx1 = Rsx
            outRy1 = Rsy
            outGLum1 = RGG_Y1 * RGpY1 / RGsumY1
            outGx1 = Gsx
            outGy1 = Gsy
            outBLum1 = BRB_Y1 * BRpY1 / BRsumY1
            outBx1 = Bsx
            outBy1 = Bsy
        End If

        If BRx1 >= Rsx Or BRx1 < Bsx Then
            dist1c = ((Wsx - RGx1) ^ 2 + (Wsy - RGy1) ^ 2) ^ 0.5
            dist1a = ((Wsx - GBx1) ^ 2 + (Wsy - GBy1) ^ 2) ^ 0.5
            GBpX1 = GBx1 * (RGsumX1 + RGsumY1 + RGsumZ1) * dist1c / dist1a
            GBpY1 = GBy1 * (RGsumX1 + RGsumY1 + RGsumZ1) * dist1c / dist1a
            GBpZ1 = (RGsumX1 + RGsumY1 + RGsumZ1) * dist1c / dist1a - GBpX1 - GBpY1
            RGpX1 = RGx1 * (GBsumX1 + GBsumY1 + GBsumZ1) * dist1a / dist1c
            RGpY1 = RGy1 * (GBsumX1 + GBsumY1 + GBsumZ1) * dist1a / dist1c
            RGpZ1 = (GBsumX1 + GBsumY1 + GBsumZ1) * dist1a / dist1c - RGpX1 - RGpY1
            If GBpX1 > GBsumX1 Then
                GBpX1 = GBsumX1
                GBpY1 = GBsumY1
                GBpZ1 = GBsumZ1
            Else
                RGpX1 = RGsumX1
                RGpY1 = RGsumY1
                RGpZ1 = RGsumZ1
            End If
            outRLum1 = RGR_Y1 * RGpY1 / RGsumY1
            outRx1 = Rsx
            outRy1 = Rsy
            outGLum1 = RGG_Y1 * RGpY1 / RGsumY1 + GBG_Y1 * GBpY1 / GBsumY1
            outGx1 = Gsx
            outGy1 = Gsy
            outBLum1 = GBB_Y1 * GBpY1 / GBsumY1
            outBx1 = Bsx
            outBy1 = Bsy
        End If

        If RGx1 > Rsx Or RGx1 <= Gsx Then
            dist1b = ((Wsx - GBx1) ^ 2 + (Wsy - GBy1) ^ 2) ^ 0.5
            dist1c = ((Wsx - BRx1) ^ 2 + (Wsy - BRy1) ^ 2) ^ 0.5
            BRpX1 = BRx1 * (GBsumX1 + GBsumY1 + GBsumZ1) * dist1b / dist1c
            BRpY1 = BRy1 * (GBsumX1 + GBsumY1 + GBsumZ1) * dist1b / dist1c
            BRpZ1 = (GBsumX1 + GBsumY1 + GBsumZ1) * dist1b / dist1c - BRpX1 - BRpY1
            GBpX1 = GBx1 * (BRsumX1 + BRsumY1 + BRsumZ1) * dist1c / dist1b
            GBpY1 = GBy1 * (BRsumX1 + BRsumY1 + BRsumZ1) * dist1c / dist1b
            GBpZ1 = (BRsumX1 + BRsumY1 + BRsumZ1) * dist1c / dist1b - GBpX1 - GBpY1
            If BRpX1 > BRsumX1 Then
                BRpX1 = BRsumX1
                BRpY1 = BRsumY1
                BRpZ1 = BRsumZ1
            Else
                GBpX1 = GBsumX1
                GBpY1 = GBsumY1
                GBpZ1 = GBsumZ1
            End If
            outRLum1 = BRR_Y1 * BRpY1 / BRsumY1
            outRx1 = Rsx
            outRy1 = Rsy
            outGLum1 = GBG_Y1 * GBpY1 / GBsumY1
            outGx1 = Gsx
            outGy1 = Gsy
            outBLum1 = BRB_Y1 * BRpY1 / BRsumY1 + GBB_Y1 * GBpY1 / GBsumY1
            outBx1 = Bsx
            outBy1 = Bsy
        End If

        ' Chromaticity and luminance of the pass-1 result, which becomes the starting mix of pass
        ' 2.
        calcx1 = (outRx1 * outRLum1 / outRy1 + outGx1 * outGLum1 / outGy1 + outBx1 * outBLum1 / outBy1) / (outRLum1 / outRy1 + outGLum1 / outGy1 + outBLum1 / outBy1)
        calcy1 = (outRLum1 + outGLum1 + outBLum1) / (outRLum1 / outRy1 + outGLum1 / outGy1 + outBLum1 / outBy1)
        calcLum1 = outRLum1 + outGLum1 + outBLum1

        ' Pass 2 keeps the same chromaticities, takes pass 1's luminances and aims at Wtargetsx,
        ' Wtargetsy instead of W.
        Rsx2 = outRx1
        Rsy2 = outRy1
        RY2 = outRLum1
        RX2 = Rsx2 * RY2 / Rsy2
        RZ2 = RY2 / Rsy2 - RX2 - RY2
        Gsx2 = outGx1
        Gsy2 = outGy1
        GY2 = outGLum1
        GX2 = Gsx2 * GY2 / Gsy2
        GZ2 = GY2 / Gsy2 - GX2 - GY2
        Bsx2 = outBx1
        Bsy2 = outBy1
        BY2 = outBLum1
        BX2 = Bsx2 * BY2 / Bsy2
        BZ2 = BY2 / Bsy2 - BX2 - BY2

        mixx2 = calcx1
        mixy2 = calcy1
        mixLum2 = calcLum1
        tgtx = Wtargetsx
        tgty = Wtargetsy

        ' Same line and intersection construction as pass 1, now through the target point.
        If mixx2 <> tgtx Then
            Wa2 = (mixy2 - tgty) / (mixx2 - tgtx)
            Wb2 = mixy2 - Wa2 * mixx2
        End If

        If Wa2 <> (Gsy2 - Rsy2) / (Gsx2 - Rsx2) Then
            If Gsx2 <> Rsx2 Then
                RGa2 = (Gsy2 - Rsy2) / (Gsx2 - Rsx2)
                RGb2 = Rsy2 - RGa2 * Rsx2
                If mixx2 <> tgtx Then
                    RGx2 = -(RGb2 - Wb2) / (RGa2 - Wa2)
                Else
                    RGx2 = tgtx
                End If
                RGy2 = RGa2 * RGx2 + RGb2
            ElseIf mixx2 <> tgtx Then
                RGx2 = Rsx2
                RGy2 = Wa2 * RGx2 + Wb2
            Else
                flagRG2 = 0
            End If
        Else
            flagRG2 = 0
        End If

        If Wa2 <> (Bsy2 - Gsy2) / (Bsx2 - Gsx2) Then
            If Bsx2 <> Gsx2 Then
                GBa2 = (Bsy2 - Gsy2) / (Bsx2 - Gsx2)
                GBb2 = Gsy2 - GBa2 * Gsx2
                If mixx2 <> tgtx Then
                    GBx2 = -(GBb2 - Wb2) / (GBa2 - Wa2)
                Else
                    GBx2 = tgtx
                End If
                GBy2 = GBa2 * GBx2 + GBb2
            ElseIf mixx2 <> tgtx Then
                GBx2 = Gsx2
                GBy2 = Wa2 * GBx2 + Wb2
            Else
                flagGB2 = 0
            End If
        Else
            flagGB2 = 0
        End If

        If Wa2 <> (Rsy2 - Bsy2) / (Rsx2 - Bsx2) Then
            If Rsx2 <> Bsx2 Then
                BRa2 = (Rsy2 - Bsy2) / (Rsx2 - Bsx2)
                BRb2 = Bsy2 - BRa2 * Bsx2
                If mixx2 <> tgtx Then
                    BRx2 = -(BRb2 - Wb2) / (BRa2 - Wa2)
                Else
                    BRx2 = tgtx
                End If
                BRy2 = BRa2 * BRx2 + BRb2
            ElseIf mixx2 <> tgtx Then
                BRx2 = Bsx2
                BRy2 = Wa2 * BRx2 + Wb2
            Else
                flagBR2 = 0
            End If
        Else
            flagBR2 = 0
        End If

        RGtR_X2 = Rsx2 * (GX2 + GY2 + GZ2) * ((Gsx2 - RGx2) ^ 2 + (Gsy2 - RGy2) ^ 2) ^ 0.5 / ((Rsx2 - RGx2) ^ 2 + (Rsy2 - RGy2) ^ 2) ^ 0.5
        RGtR_Y2 = Rsy2 * (GX2 + GY2 + GZ2) * ((Gsx2 - RGx2) ^ 2 + (Gsy2 - RGy2) ^ 2) ^ 0.5 / ((Rsx2 - RGx2) ^ 2 + (Rsy2 - RGy2) ^ 2) ^ 0.5
        RGtR_Z2 = (GX2 + GY2 + GZ2) * ((Gsx2 - RGx2) ^ 2 + (Gsy2 - RGy2) ^ 2) ^ 0.5 / ((Rsx2 - RGx2) ^ 2 + (Rsy2 - RGy2) ^ 2) ^ 0.5 - RGtR_X2 - RGtR_Y2
        RGtG_X2 = Gsx2 * (RX2 + RY2 + RZ2) * ((Rsx2 - RGx2) ^ 2 + (Rsy2 - RGy2) ^ 2) ^ 0.5 / ((Gsx2 - RGx2) ^ 2 + (Gsy2 - RGy2) ^ 2) ^ 0.5
        RGtG_Y2 = Gsy2 * (RX2 + RY2 + RZ2) * ((Rsx2 - RGx2) ^ 2 + (Rsy2 - RGy2) ^ 2) ^ 0.5 / ((Gsx2 - RGx2) ^ 2 + (Gsy2 - RGy2) ^ 2) ^ 0.5
        RGtG_Z2 = (RX2 + RY2 + RZ2) * ((Rsx2 - RGx2) ^ 2 + (Rsy2 - RGy2) ^ 2) ^ 0.5 / ((Gsx2 - RGx2) ^ 2 + (Gsy2 - RGy2) ^ 2) ^ 0.5 - RGtG_X2 - RGtG_Y2
        ' Same keep-or-scale choice as pass 1, written over the trial values in place.
        If RGtR_X2 > RX2 Then
            RGtR_X2 = RX2
            RGtR_Y2 = RY2
            RGtR_Z2 = RZ2
        Else
            RGtG_X2 = GX2
            RGtG_Y2 = GY2
            RGtG_Z2 = GZ2
        End If

        GBtG_X2 = Gsx2 * (BX2 + BY2 + BZ2) * ((Bsx2 - GBx2) ^ 2 + (Bsy2 - GBy2) ^ 2) ^ 0.5 / ((Gsx2 - GBx2) ^ 2 + (Gsy2 - GBy2) ^ 2) ^ 0.5
        GBtG_Y2 = Gsy2 * (BX2 + BY2 + BZ2) * ((Bsx2 - GBx2) ^ 2 + (Bsy2 - GBy2) ^ 2) ^ 0.5 / ((Gsx2 - GBx2) ^ 2 + (Gsy2 - GBy2) ^ 2) ^ 0.5
        GBtG_Z2 = (BX2 + BY2 + BZ2) * ((Bsx2 - GBx2) ^ 2 + (Bsy2 - GBy2) ^ 2) ^ 0.5 / ((Gsx2 - GBx2) ^ 2 + (Gsy2 - GBy2) ^ 2) ^ 0.5 - GBtG_X2 - GBtG_Y2
        GBtB_X2 = Bsx2 * (GX2 + GY2 + GZ2) * ((Gsx2 - GBx2) ^ 2 + (Gsy2 - GBy2) ^ 2) ^ 0.5 / ((Bsx2 - GBx2) ^ 2 + (Bsy2 - GBy2) ^ 2) ^ 0.5
        GBtB_Y2 = Bsy2 * (GX2 + GY2 + GZ2) * ((Gsx2 - GBx2) ^ 2 + (Gsy2 - GBy2) ^ 2) ^ 0.5 / ((Bsx2 - GBx2) ^ 2 + (Bsy2 - GBy2) ^ 2) ^ 0.5
        GBtB_Z2 = (GX2 + GY2 + GZ2) * ((Gsx2 - GBx2) ^ 2 + (Gsy2 - GBy2) ^ 2) ^ 0.5 / ((Bsx2 - GBx2) ^ 2 + (Bsy2 - GBy2) ^ 2) ^ 0.5 - GBtB_X2 - GBtB_Y2
        If GBtG_X2 > GX2 Then
            GBtG_X2 = GX2
            GBtG_Y2 = GY2
            GBtG_Z2 = GZ2
        Else
            GBtB_X2 = BX2
            GBtB_Y2 = BY2
            GBtB_Z2 = BZ2
        End If

        BRtB_X2 = Bsx2 * (RX2 + RY2 + RZ2) * ((Rsx2 - BRx2) ^ 2 + (Rsy2 - BRy2) ^ 2) ^ 0.5 / ((Bsx2 - BRx2) ^ 2 + (Bsy2 - BRy2) ^ 2) ^ 0.5
        BRtB_Y2 = Bsy2 * (RX2 + RY2 + RZ2) * ((Rsx2 - BRx2) ^ 2 + (Rsy2 - BRy2) ^ 2) ^ 0.5 / ((Bsx2 - BRx2) ^ 2 + (Bsy2 - BRy2) ^ 2) ^ 0.5
        BRtB_Z2 = (RX2 + RY2 + RZ2) * ((Rsx2 - BRx2) ^ 2 + (Rsy2 - BRy2) ^ 2) ^ 0.5 / ((Bsx2 - BRx2) ^ 2 + (Bsy2 - BRy2) ^ 2) ^ 0.5 - BRtB_X2 - BRtB_Y2
        BRtR_X2 = Rsx2 * (BX2 + BY2 + BZ2) * ((Bsx2 - BRx2) ^ 2 + (Bsy2 - BRy2) ^ 2) ^ 0.5 / ((Rsx2 - BRx2) ^ 2 + (Rsy2 - BRy2) ^ 2) ^ 0.5
        BRtR_Y2 = Rsy2 * (BX2 + BY2 + BZ2) * ((Bsx2 - BRx2) ^ 2 + (Bsy2 - BRy2) ^ 2) ^ 0.5 / ((Rsx2 - BRx2) ^ 2 + (Rsy2 - BRy2) ^ 2) ^ 0.5
        BRtR_Z2 = (BX2 + BY2 + BZ2) * ((Bsx2 - BRx2) ^ 2 + (Bsy2 - BRy2) ^ 2) ^ 0.5 / ((Rsx2 - BRx2) ^ 2 + (Rsy2 - BRy2) ^ 2) ^ 0.5 - BRtR_X2 - BRtR_Y2
        If BRtB_X2 > BX2 Then
            BRtB_X2 = BX2
            BRtB_Y2 = BY2
            BRtB_Z2 = BZ2
        Else
            BRtR_X2 = RX2
            BRtR_Y2 = RY2
            BRtR_Z2 = RZ2
        End If

        RGsumX2 = RGtR_X2 + RGtG_X2
        RGsumY2 = RGtR_Y2 + RGtG_Y2
        RGsumZ2 = RGtR_Z2 + RGtG_Z2
        GBsumX2 = GBtG_X2 + GBtB_X2
        GBsumY2 = GBtG_Y2 + GBtB_Y2
        GBsumZ2 = GBtG_Z2 + GBtB_Z2
        BRsumX2 = BRtB_X2 + BRtR_X2
        BRsumY2 = BRtB_Y2 + BRtR_Y2
        BRsumZ2 = BRtB_Z2 + BRtR_Z2

        ' Same side selection as pass 1, with distances measured to the target point.
        If GBx2 > Gsx2 Or GBx2 <= Bsx2 Then
            dist2a = ((tgtx - BRx2) ^ 2 + (tgty - BRy2) ^ 2) ^ 0.5
            dist2b = ((tgtx - RGx2) ^ 2 + (tgty - RGy2) ^ 2) ^ 0.5
            RGpX2 = RGx2 * (BRsumX2 + BRsumY2 + BRsumZ2) * dist2a / dist2b
            RGpY2 = RGy2 * (BRsumX2 + BRsumY2 + BRsumZ2) * dist2a / dist2b
            RGpZ2 = (BRsumX2 + BRsumY2 + BRsumZ2) * dist2a / dist2b - RGpX2 - RGpY2
            BRpX2 = BRx2 * (RGsumX2 + RGsumY2 + RGsumZ2) * dist2b / dist2a
            BRpY2 = BRy2 * (RGsumX2 + RGsumY2 + RGsumZ2) * dist2b / dist2a
            BRpZ2 = (RGsumX2 + RGsumY2 + RGsumZ2) * dist2b / dist2a - BRpX2 - BRpY2
            If RGpX2 > RGsumX2 Then
                RGpX2 = RGsumX2
                RGpY2 = RGsumY2
                RGpZ2 = RGsumZ2
            Else
                BRpX2 = BRsumX2
                BRpY2 = BRsumY2
                BRpZ2 = BRsumZ2
            End If
            outRLum2 = RGtR_Y2 * RGpY2 / RGsumY2 + BRtR_Y2 * BRpY2 / BRsumY2
            outRx2 = Rsx2
            outRy2 = Rsy2
            outGLum2 = RGtG_Y2 * RGpY2 / RGsumY2
            outGx2 = Gsx2
            outGy2 = CSng(Gsy2)
            outBLum2 = BRtB_Y2 * BRpY2 / BRsumY2
            outBx2 = Bsx2
            outBy2 = Bsy2
        End If

        If BRx2 >= Rsx2 Or BRx2 < Bsx Then
            dist2c = ((tgtx - RGx2) ^ 2 + (tgty - RGy2) ^ 2) ^ 0.5
            dist2a = ((tgtx - GBx2) ^ 2 + (tgty - GBy2) ^ 2) ^ 0.5
            GBpX2 = GBx2 * (RGsumX2 + RGsumY2 + RGsumZ2) * dist2c / dist2a
            GBpY2 = GBy2 * (RGsumX2 + RGsumY2 + RGsumZ2) * dist2c / dist2a
            GBpZ2 = (RGsumX2 + RGsumY2 + RGsumZ2) * dist2c / dist2a - GBpX2 - GBpY2
            RGpX2 = RGx2 * (GBsumX2 + GBsumY2 + GBsumZ2) * dist2a / dist2c
            RGpY2 = RGy2 * (GBsumX2 + GBsumY2 + GBsumZ2) * dist2a / dist2c
            RGpZ2 = (GBsumX2 + GBsumY2 + GBsumZ2) * dist2a / dist2c - RGpX2 - RGpY2
            If GBpX2 > GBsumX2 Then
                GBpX2 = GBsumX2
                GBpY2 = GBsumY2
                GBpZ2 = GBsumZ2
            Else
                RGpX2 = RGsumX2
                RGpY2 = RGsumY2
                RGpZ2 = RGsumZ2
            End If
            outRLum2 = RGtR_Y2 * RGpY2 / RGsumY2
            outRx2 = Rsx2
            outRy2 = Rsy2
            outGLum2 = RGtG_Y2 * RGpY2 / RGsumY2 + GBtG_Y2 * GBpY2 / GBsumY2
            outGx2 = Gsx2
            outGy2 = CSng(Gsy2)
            outBLum2 = GBtB_Y2 * GBpY2 / GBsumY2
            outBx2 = Bsx2
            outBy2 = Bsy2
        End If

        If RGx2 > Rsx2 Or RGx2 <= Gsx2 Then
            dist2b = ((tgtx - GBx2) ^ 2 + (tgty - GBy2) ^ 2) ^ 0.5
            dist2c = ((tgtx - BRx2) ^ 2 + (tgty - BRy2) ^ 2) ^ 0.5
            BRpX2 = BRx2 * (GBsumX2 + GBsumY2 + GBsumZ2) * dist2b / dist2c
            BRpY2 = BRy2 * (GBsumX2 + GBsumY2 + GBsumZ2) * dist2b / dist2c
            BRpZ2 = (GBsumX2 + GBsumY2 + GBsumZ2) * dist2b / dist2c - BRpX2 - BRpY2
            GBpX2 = GBx2 * (BRsumX2 + BRsumY2 + BRsumZ2) * dist2c / dist2b
            GBpY2 = GBy2 * (BRsumX2 + BRsumY2 + BRsumZ2) * dist2c / dist2b
            GBpZ2 = (BRsumX2 + BRsumY2 + BRsumZ2) * dist2c / dist2b - GBpX2 - GBpY2
            If BRpX2 > BRsumX2 Then
                BRpX2 = BRsumX2
                BRpY2 = BRsumY2
                BRpZ2 = BRsumZ2
            Else
                GBpX2 = GBsumX2
                GBpY2 = GBsumY2
                GBpZ2 = GBsumZ2
            End If
            outRLum2 = BRtR_Y2 * BRpY2 / BRsumY2
            outRx2 = Rsx2
            outRy2 = Rsy2
            outGLum2 = GBtG_Y2 * GBpY2 / GBsumY2
            outGx2 = Gsx2
            outGy2 = CSng(Gsy2)
            outBLum2 = BRtB_Y2 * BRpY2 / BRsumY2 + GBtB_Y2 * GBpY2 / GBsumY2
            outBx2 = Bsx2
            outBy2 = Bsy2
        End If

        calcx2 = (outRx2 * outRLum2 / outRy2 + outGx2 * outGLum2 / outGy2 + outBx2 * outBLum2 / outBy2) / (outRLum2 / outRy2 + outGLum2 / outGy2 + outBLum2 / outBy2)
        calcy2 = (outRLum2 + outGLum2 + outBLum2) / (outRLum2 / outRy2 + outGLum2 / outGy2 + outBLum2 / outBy2)
        calcLum2 = outRLum2 + outGLum2 + outBLum2

        ' Shares of the total luminance, which sum to 1. Example: 150, 300 and 50 give 0.3, 0.6
        ' and 0.1.
        RLYratio2 = outRLum2 / (outRLum2 + outGLum2 + outBLum2)
        GLYratio2 = outGLum2 / (outRLum2 + outGLum2 + outBLum2)
        BLYratio2 = outBLum2 / (outRLum2 + outGLum2 + outBLum2)

    End Sub


    ''' <summary>
    ''' Switches the test pattern over the PJ link. It maps eCol to a two-character code, sends one
    ''' command and passes the reply pattern along. It returns True only when both the open and the
    ''' send succeed. The port is closed on every path, including exceptions, which still propagate.
    ''' </summary>
    Public Function cmdUNC_TEST_PAT_SEL(mode_ As eCol) As Boolean
        Dim w As String
        Dim t As String
        Dim col As String

        cmdUNC_TEST_PAT_SEL = False

        col = ""
        Select Case mode_
            Case eCol.nOff
                col = "00"
            Case eCol.nR
                col = "21"
            Case eCol.nG
                col = "20"
            Case eCol.nB
                col = "22"
            Case eCol.nW
                col = "23"
            ' Any other value, including nBlk, uses this code.
            Case Else
                col = "24"
        End Select

        ' The colour code is placed inside a fixed command, and t is the reply pattern handed to
        ' sendCmd_PJ with it.
        w = "03 CC 00 00 02 00 " & col & " CKS"
        t = "23 CC xx xx 02 00 00 xx"

        Try
            If Not ComOpen_PJ() Then Exit Try

            If Not sendCmd_PJ(w, t, Nothing) Then Exit Try

            cmdUNC_TEST_PAT_SEL = True
        Finally
            ComClose_PJ()
        End Try
    End Function
    ''' <summary>
    ''' Reads all thirteen positions at once under the current pattern and returns a trimmed average
    ''' per position. One priming read is taken whose values are not parsed, then pAveNum + 2
    ''' rounds, dropping the highest and lowest of each series. It returns False after repeated
    ''' failures or on cancel.
    ''' </summary>
    Public Function measData(ByRef retEV() As Single, ByRef retx() As Single, ByRef rety() As Single) As Boolean
        Dim p As Integer
        Dim t As Integer
        Dim ave As Integer
        Dim tmpEV(PixelNumber - 1) As Single
        Dim minEV(PixelNumber - 1) As Single
        Dim maxEV(PixelNumber - 1) As Single
        Dim tmpx(PixelNumber - 1) As Single
        Dim minx(PixelNumber - 1) As Single
        Dim maxx(PixelNumber - 1) As Single
        Dim tmpy(PixelNumber - 1) As Single
        Dim miny(PixelNumber - 1) As Single
        Dim maxy(PixelNumber - 1) As Single
        Dim EV() As Single
        Dim ux() As Single
        Dim uy() As Single

        ' averageなので合計初期化
        For p = 0 To PixelNumber - 1
            tmpEV(p) = 0
            tmpx(p) = 0
            tmpy(p) = 0
        Next

        ReDim EV(PixelNumber - 1)
        ReDim ux(PixelNumber - 1)
        ReDim uy(PixelNumber - 1)

        lbINFO.Text = "INITIALIZE..."

        ' The nCL200 path tries up to four times and the other path twice, with waitloop(1)
        ' between tries.
        If pMesSel = eMeasSel.nCL200 Then
            If Not GET_EVXY(EV, ux, uy, PixelNumber, True) Then
                waitloop(1)
                If Not GET_EVXY(EV, ux, uy, PixelNumber, True) Then
                    waitloop(1)
                    If Not GET_EVXY(EV, ux, uy, PixelNumber, True) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, ux, uy, PixelNumber, True) Then
                            Return False
                        End If
                    End If
                End If
            End If
        Else
            If Not GET_T10EV(EV, PixelNumber, True) Then
                waitloop(1)
                If Not GET_T10EV(EV, PixelNumber, True) Then
                    Return False
                End If
            End If
        End If

        ' Two extra rounds make up for the highest and lowest readings, which are dropped.
        ave = pAveNum + 2

        For p = 0 To ave - 1
            If pIsCancel Then
                pErrorCode = "999"
                pErrorCmmt = "User Canceled!!"
                Return False
            End If
            lbINFO.Text = "READ DATA" & p.ToString & "..."
            ' Fresh zeroed arrays each round. For the T10 selection ux and uy are never filled, so
            ' the returned x and y are 0.
            ReDim EV(PixelNumber - 1)
            ReDim ux(PixelNumber - 1)
            ReDim uy(PixelNumber - 1)
            If pMesSel = eMeasSel.nCL200 Then
                If Not GET_EVXY(EV, ux, uy, PixelNumber, False) Then
                    waitloop(1)
                    If Not GET_EVXY(EV, ux, uy, PixelNumber, False) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, ux, uy, PixelNumber, False) Then
                            waitloop(1)
                            If Not GET_EVXY(EV, ux, uy, PixelNumber, False) Then
                                Return False
                            End If
                        End If
                    End If
                End If
            Else
                If Not GET_T10EV(EV, PixelNumber, False) Then
                    waitloop(1)
                    If Not GET_T10EV(EV, PixelNumber, False) Then
                        Return False
                    End If
                End If
            End If
            For t = 0 To PixelNumber - 1
                tmpEV(t) = tmpEV(t) + EV(t)
                tmpx(t) = tmpx(t) + ux(t)
                tmpy(t) = tmpy(t) + uy(t)
                If p = 0 Then
                    minEV(t) = EV(t)
                    maxEV(t) = EV(t)
                    miny(t) = uy(t)
                    maxy(t) = uy(t)
                    minx(t) = ux(t)
                    maxx(t) = ux(t)
                Else
                    If maxEV(t) < EV(t) Then
                        maxEV(t) = EV(t)
                    End If
                    If minEV(t) > EV(t) Then
                        minEV(t) = EV(t)
                    End If
                    If maxy(t) < uy(t) Then
                        maxy(t) = uy(t)
                    End If
                    If miny(t) > uy(t) Then
                        miny(t) = uy(t)
                    End If
                    If maxx(t) < ux(t) Then
                        maxx(t) = ux(t)
                    End If
                    If minx(t) > ux(t) Then
                        minx(t) = ux(t)
                    End If
                End If
            Next
        Next
        ' Example with pAveNum 3: readings 100, 102, 98, 110 and 101 sum to 511; removing 110 and
        ' 98 leaves 303, giving 101. EV, x and y each drop their own extremes.
        For t = 0 To PixelNumber - 1
            retEV(t) = (tmpEV(t) - maxEV(t) - minEV(t)) / pAveNum
            retx(t) = (tmpx(t) - maxx(t) - minx(t)) / pAveNum
            rety(t) = (tmpy(t) - maxy(t) - miny(t)) / pAveNum
        Next

        Return True
    End Function

    ''' <summary>
    ''' Measures one position at a time with a single meter moved by the PLC: ready, move to the
    ''' station, wait for confirmation, prime, then store the trimmed average of pAveNum + 2
    ''' readings at index a. reverse_ visits positions 12 down to 0. dumm_ measures only station 7
    ''' and copies its result to all thirteen positions.
    ''' </summary>
    Public Function measData_Manual(ByRef retEV() As Single, ByRef retx() As Single, ByRef rety() As Single, Optional dumm_ As Boolean = False, Optional reverse_ As Boolean = False) As Boolean
        Dim max As Integer
        Dim EV(0) As Single
        Dim px(0) As Single
        Dim py(0) As Single
        Dim minEV As Single
        Dim maxEV As Single
        Dim sumEV As Single
        Dim minx As Single
        Dim maxx As Single
        Dim sumx As Single
        Dim miny As Single
        Dim maxy As Single
        Dim sumy As Single
        Dim h As Integer
        Dim a As Integer
        Dim s As Integer
        Dim i As Integer

        max = pAveNum + 2

        For h = 0 To 12
            a = h
            If reverse_ Then a = 12 - h

            'PLC
            If Not READY_PLC() Then Return False
            s = a + 1

            ' Station numbers start at 1, so position a uses station a + 1. With dumm_ the single
            ' pass goes to station 7, which is position 6.
            If dumm_ And a = 0 Then s = 7
            If Not MOVE_PLC(s) Then Return False
            waitloop(5)


            ' Polls up to 20 times with waitloop(5) between tries. Only error 324 means keep
            ' waiting; any other code left by CONFIRM_PLC, or the twentieth failure, ends the
            ' measurement.
            For i = 0 To 19
                If CONFIRM_PLC(s) Then
                    Exit For
                End If
                If pErrorCode <> "324" Then
                    Return False
                End If
                If i = 19 Then
                    Return False
                End If
                waitloop(5)
            Next
            'End PLC

            pInfo = a.ToString
            If dumm_ Then
                pInfo = "6"
            End If

            If pMesSel = eMeasSel.nCL200 Then

                ' For the nCL200 selection the priming read happens only when a is 0, which with
                ' reverse_ is the last position visited. The other selection primes at every
                ' position.
                If a = 0 Then
                    lbINFO.Text = "INITIALIZE..."
                    If Not GET_EVXY(EV, px, py, 1, True) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, px, py, 1, True) Then
                            waitloop(1)
                            If Not GET_EVXY(EV, px, py, 1, True) Then
                                waitloop(1)
                                If Not GET_EVXY(EV, px, py, 1, True) Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                lbINFO.Text = "INITIALIZE..."
                If Not GET_T10EV(EV, 1, True) Then
                    waitloop(1)
                    If Not GET_T10EV(EV, 1, True) Then
                        Return False
                    End If
                End If
            End If

            sumEV = 0
            sumx = 0
            sumy = 0


            For i = 0 To max - 1

                If pIsCancel Then
                    pErrorCode = "999"
                    pErrorCmmt = "User Canceled!!"
                    Return False
                End If
                lbINFO.Text = "READ DATA" & a.ToString & "..." & i.ToString
                If dumm_ Then
                    lbINFO.Text = "READ DATA6..." & i.ToString
                End If

                If pMesSel = eMeasSel.nCL200 Then
                    If Not GET_EVXY(EV, px, py, 1, False) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, px, py, 1, False) Then
                            waitloop(1)
                            If Not GET_EVXY(EV, px, py, 1, False) Then
                                waitloop(1)
                                If Not GET_EVXY(EV, px, py, 1, False) Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                Else

                    If Not GET_T10EV(EV, 1, False) Then
                        waitloop(1)
                        If Not GET_T10EV(EV, 1, False) Then
                            Return False
                        End If
                    End If
                End If


                sumEV = sumEV + EV(0)
                sumx = sumx + px(0)
                sumy = sumy + py(0)
                If i = 0 Then
                    minEV = EV(0)
                    maxEV = EV(0)
                    miny = py(0)
                    maxy = py(0)
                    minx = px(0)
                    maxx = px(0)
                Else
                    If maxEV < EV(0) Then maxEV = EV(0)
                    If minEV > EV(0) Then minEV = EV(0)
                    If maxy < py(0) Then maxy = py(0)
                    If miny > py(0) Then miny = py(0)
                    If maxx < px(0) Then maxx = px(0)
                    If minx > px(0) Then minx = px(0)
                End If
            Next
            ' Trimmed average for this position, computed as in measData.
            retEV(a) = (sumEV - maxEV - minEV) / pAveNum
            retx(a) = (sumx - maxx - minx) / pAveNum
            rety(a) = (sumy - maxy - miny) / pAveNum

            ' dumm_ stops after the first position, and its value stands for all thirteen.
            If dumm_ And a = 0 Then

                For s = 1 To 12
                    retEV(s) = retEV(0)
                    retx(s) = retx(0)
                    rety(s) = rety(0)
                Next
                Exit For
            End If

        Next
        Return True
    End Function

    ''' <summary>
    ''' First reads the reference under red, green and blue into retcal. Then, for each position
    ''' after the operator confirms, it reads the same three patterns and checks each against the
    ''' reference. Results go to indices 0 to 12 and the reference to index PixelNumber, so the
    ''' arrays need PixelNumber + 1 elements.
    ''' </summary>
    Public Function measData_Calib(ByRef retR() As Single, retG() As Single, retB() As Single) As Boolean
        Dim max As Integer
        Dim EV(0) As Single
        Dim px(0) As Single
        Dim py(0) As Single
        Dim i As Integer
        Dim minEV As Single
        Dim maxEV As Single
        Dim sumEV As Single
        Dim retcal(2) As Single
        Dim com_R(2) As Single
        Dim k As Integer
        Dim j As Integer
        Dim m As Integer
        Dim n As Integer

        max = pAveNum + 2
        pInfo = "-1"
        ' pInfo is -1 for the reference step and the position index later. Abort cancels either
        ' step.
        If formInfo.ShowDialog() = DialogResult.Abort Then
            pErrorCode = "999"
            pErrorCmmt = "User Canceled!!"
            Return False
        End If
        lbINFO.Text = "INITIALIZE..."
        If pMesSel = eMeasSel.nCL200 Then
            If Not GET_EVXY(EV, px, py, 1, True) Then
                waitloop(1)
                If Not GET_EVXY(EV, px, py, 1, True) Then
                    waitloop(1)
                    If Not GET_EVXY(EV, px, py, 1, True) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, px, py, 1, True) Then
                            Return False
                        End If
                    End If
                End If
            End If
        Else
            If Not GET_T10EV(EV, 1, True) Then
                waitloop(1)
                If Not GET_T10EV(EV, 1, True) Then
                    Return False
                End If
            End If

        End If

        For i = 0 To 2

            If pMeasMode = eMeasMode.nAuto Then
                lbINFO.Text = "UNC TESTPAT..."
                If Not cmdUNC_TEST_PAT_SEL(CType(i, eCol)) Then
                    waitloop(2)
                    If Not cmdUNC_TEST_PAT_SEL(CType(i, eCol)) Then
                        formUpdate(eMainStatus.nERROR)
                        Return False
                    End If
                End If

                'PC start
                waitloop(2)
                If pIsCancel Then
                    pErrorCode = "999"
                    pErrorCmmt = "User Canceled!!"
                    formUpdate(eMainStatus.nERROR)
                    Return False
                End If
            End If
            sumEV = 0
            For j = 0 To max - 1
                If pIsCancel Then
                    pErrorCode = "999"
                    pErrorCmmt = "User Canceled!!"
                    Return False
                End If
                If i = 0 Then
                    lbINFO.Text = "READ DATACL200A基準器...R..." & j.ToString
                End If
                If i = 1 Then
                    lbINFO.Text = "READ DATACL200A基準器...G..." & j.ToString
                End If
                If i = 2 Then
                    lbINFO.Text = "READ DATACL200A基準器...B..." & j.ToString
                End If
                If pMesSel = eMeasSel.nCL200 Then
                    If Not GET_EVXY(EV, px, py, 1, False) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, px, py, 1, False) Then
                            waitloop(1)
                            If Not GET_EVXY(EV, px, py, 1, False) Then
                                waitloop(1)
                                If Not GET_EVXY(EV, px, py, 1, False) Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                Else
                    If Not GET_T10EV(EV, 1, False) Then
                        waitloop(1)
                        If Not GET_T10EV(EV, 1, False) Then
                            Return False
                        End If
                    End If
                End If

                sumEV = sumEV + EV(0)
                If j = 0 Then
                    minEV = EV(0)
                    maxEV = EV(0)
                Else
                    If maxEV < EV(0) Then maxEV = EV(0)
                    If minEV > EV(0) Then minEV = EV(0)
                End If
            Next
            ' Trimmed average per colour, as in measData.
            retcal(i) = (sumEV - maxEV - minEV) / pAveNum

        Next

        For k = 0 To 12
' Retry target. A rejected reading repeats the whole position: dialog, readiness, priming and all
' three colours.
RetryPixel:
            pInfo = k.ToString

            If formInfo.ShowDialog() = DialogResult.Abort Then
                pErrorCode = "999"
                pErrorCmmt = "User Canceled!!"
                Return False
            End If

            If pMesSel = eMeasSel.nCL200 Then
                ' The meter is readied again for every position.
                If Not READY_CL200(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                    waitloop(2)
                    If Not READY_CL200(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                        formUpdate(eMainStatus.nERROR)
                        Return False
                    End If
                End If
            Else
                If Not READY_T10(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                    waitloop(2)
                    If Not READY_T10(CInt(IIf(pOneCL200, 1, PixelNumber))) Then
                        formUpdate(eMainStatus.nERROR)
                        Return False
                    End If
                End If

            End If
            lbINFO.Text = "INITIALIZE..."
            If pMesSel = eMeasSel.nCL200 Then
                If Not GET_EVXY(EV, px, py, 1, True) Then
                    waitloop(1)
                    If Not GET_EVXY(EV, px, py, 1, True) Then
                        waitloop(1)
                        If Not GET_EVXY(EV, px, py, 1, True) Then
                            waitloop(1)
                            If Not GET_EVXY(EV, px, py, 1, True) Then
                                Return False
                            End If
                        End If
                    End If
                End If
            Else
                If Not GET_T10EV(EV, 1, True) Then
                    waitloop(1)
                    If Not GET_T10EV(EV, 1, True) Then
                        Return False
                    End If
                End If
            End If

            For m = 0 To 2
                If pMeasMode = eMeasMode.nAuto Then
                    lbINFO.Text = "UNC TESTPAT..."
                    If Not cmdUNC_TEST_PAT_SEL(CType(m, eCol)) Then
                        waitloop(2)
                        If Not cmdUNC_TEST_PAT_SEL(CType(m, eCol)) Then
                            formUpdate(eMainStatus.nERROR)
                            Return False
                        End If
                    End If

                    'PC start
                    waitloop(2)
                    If pIsCancel Then
                        pErrorCode = "999"
                        pErrorCmmt = "User Canceled!!"
                        formUpdate(eMainStatus.nERROR)
                        Return False
                    End If
                End If

                sumEV = 0
                For n = 0 To max - 1

                    If pIsCancel Then
                        pErrorCode = "999"
                        pErrorCmmt = "User Canceled!!"
                        Return False
                    End If
                    If pMesSel = eMeasSel.nCL200 Then
                        If m = 0 Then
                            lbINFO.Text = "READ DATA CL200A No." & k.ToString & "...R..." & n.ToString
                        End If
                        If m = 1 Then
                            lbINFO.Text = "READ DATA CL200A No." & k.ToString & "...G..." & n.ToString
                        End If
                        If m = 2 Then
                            lbINFO.Text = "READ DATA CL200A No." & k.ToString & "...B..." & n.ToString
                        End If
                        If Not GET_EVXY(EV, px, py, 1, False) Then
                            waitloop(1)
                            If Not GET_EVXY(EV, px, py, 1, False) Then
                                waitloop(1)
                                If Not GET_EVXY(EV, px, py, 1, False) Then
                                    waitloop(1)
                                    If Not GET_EVXY(EV, px, py, 1, False) Then
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Else
                        If m = 0 Then
                            lbINFO.Text = "READ DATA T10A No." & k.ToString & "...R..." & n.ToString
                        End If
                        If m = 1 Then
                            lbINFO.Text = "READ DATA T10A No." & k.ToString & "...G..." & n.ToString
                        End If
                        If m = 2 Then
                            lbINFO.Text = "READ DATA T10A No." & k.ToString & "...B..." & n.ToString
                        End If
                        If Not GET_T10EV(EV, 1, False) Then
                            waitloop(1)
                            If Not GET_T10EV(EV, 1, False) Then
                                Return False
                            End If
                        End If
                    End If

                    sumEV = sumEV + EV(0)
                    If n = 0 Then
                        minEV = EV(0)
                        maxEV = EV(0)
                    Else
                        If maxEV < EV(0) Then maxEV = EV(0)
                        If minEV > EV(0) Then minEV = EV(0)
                    End If
                Next
                com_R(m) = (sumEV - maxEV - minEV) / pAveNum
                ' Each colour must stay within ±15 % of the reference. Example: a reference of 400
                ' and a reading of 470 give 1.175 and are rejected; 440 gives 1.1 and passes.
                If ((com_R(m) / retcal(m)) > 1.15) Or ((com_R(m) / retcal(m)) < 0.85) Then
                    pErrorCode = "009"
                    pErrorCmmt = "CL-200A Brhitness Error!!"
                    If MsgBox(pErrorCode & ":" & pErrorCmmt & vbCrLf & "RETRY NOW ?", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        GoTo RetryPixel
                    Else
                        Return False
                    End If
                End If
            Next

            retR(k) = com_R(0)
            retG(k) = com_R(1)
            retB(k) = com_R(2)

        Next

        ' Index PixelNumber carries the reference readings back to btCALIB_Click.
        retR(PixelNumber) = retcal(0)
        retG(PixelNumber) = retcal(1)
        retB(PixelNumber) = retcal(2)

        Return True
    End Function

    'CL200A function
    Public Function READY_CL200(measnum As Integer) As Boolean
        ' READY_CL200 opens the meter port, sends two fixed setup commands, then sends one command
        ' per position with its ID and checks each reply with ErrCheck. The port stays open for
        ' the readers, and the callers close it in their Finally blocks.
        Dim cmd As String
        Dim ans As String

        READY_CL200 = False
        Dim p As Integer

        lbINFO.Text = "READY CL200..."
        If Not ComOpen_CL200() Then Exit Function
        cmd = "00541   "
        ans = ""

        If Not CmdSend_CL200(cmd, ans, 14) Then Exit Function
        waitloop(0.5)

        cmd = "99551  0"
        If Not CmdSend_CL200(cmd, ans, 0) Then Exit Function

        waitloop(0.5)

        For p = 0 To measnum - 1
            ' IDs are zero-padded to two digits: 3 becomes 03.
            cmd = pMainData(p).CL200.ToString("00") & "4010" & "  "
            If Not CmdSend_CL200(cmd, ans, 14) Then Exit Function
            If Not ErrCheck(ans, "40") Then Exit Function

        Next
        waitloop(0.175)
        READY_CL200 = True

    End Function

    ''' <summary>
    ''' Opens the same port and sends the two setup commands, the second ending in pT10Spd as one
    ''' digit. No per-position command or check follows.
    ''' </summary>
    Public Function READY_T10(measnum As Integer) As Boolean
        Dim cmd As String
        Dim ans As String

        READY_T10 = False

        lbINFO.Text = "READY T10..."
        If Not ComOpen_CL200() Then Exit Function
        cmd = "00541   "
        ans = ""

        If Not CmdSend_CL200(cmd, ans, 14) Then Exit Function
        waitloop(0.5)

        cmd = "99550" & "  " & pT10Spd.ToString
        If Not CmdSend_CL200(cmd, ans, 0) Then Exit Function

        waitloop(0.5)

        READY_T10 = True

    End Function

    ''' <summary>
    ''' Sends a group command, then queries each position by ID. Unless dumm_ is set, each reply is
    ''' checked and its last 18 characters are split into three 6-character fields for EV, x and y.
    ''' With dumm_ the queries are sent but nothing is parsed.
    ''' </summary>
    Public Function GET_EVXY(ByRef retEV() As Single, ByRef retx() As Single, ByRef rety() As Single, measnum As Integer, Optional dumm_ As Boolean = False) As Boolean
        Dim cmd As String
        Dim ans As String
        Dim tmp As String
        Dim x As String
        Dim y As String
        Dim w As String

        Dim mes As String

        mes = lbINFO.Text

        GET_EVXY = False
        Dim p As Integer

        'Cont Meas
        cmd = "994021  "
        ans = ""

        If Not CmdSend_CL200(cmd, ans, 0) Then Exit Function
        waitloop(0.5)

        For p = 0 To measnum - 1
            cmd = pMainData(p).CL200.ToString("00") & "021200"

            If Not CmdSend_CL200(cmd, ans, 32) Then Exit Function
            If dumm_ = False Then
                If measnum > 1 Then
                    ' Appends the position index to the message that was showing when the call
                    ' began.
                    lbINFO.Text = mes & p.ToString
                End If
                If Not ErrCheck(ans, "02") Then Exit Function
                tmp = Strings.Right(ans, 18)
                x = Strings.Left(tmp, 6)
                y = Mid(tmp, 7, 6)
                w = Strings.Right(tmp, 6)
                ' Each field is a 5-digit mantissa followed by one exponent digit, giving mantissa
                ' × 10^(exponent − 4). Example: field 123453 gives 12345 × 10^−1 = 1234.5.
                retEV(p) = CSng(Val(Strings.Left(x, 5)) * 10 ^ (Val(Strings.Right(x, 1)) - 4))
                retx(p) = CSng(Val(Strings.Left(y, 5)) * 10 ^ (Val(Strings.Right(y, 1)) - 4))
                rety(p) = CSng(Val(Strings.Left(w, 5)) * 10 ^ (Val(Strings.Right(w, 1)) - 4))

            End If

        Next
        'End Cont Meas

        Return True

    End Function

    ''' <summary>
    ''' Queries each position by ID with one of two codes chosen by pT10CCF, followed by the range
    ''' digit pT10Rng. Only the first 6-character field of the reply's last 18 characters is parsed,
    ''' in the same mantissa-and-exponent form as GET_EVXY.
    ''' </summary>
    Public Function GET_T10EV(ByRef ret() As Single, measnum As Integer, Optional dumm_ As Boolean = False) As Boolean
        Dim cmd As String
        Dim ans As String
        Dim tmp As String
        Dim mes As String

        mes = lbINFO.Text

        GET_T10EV = False

        Dim p As Integer

        'T10 Meas
        cmd = ""
        ans = ""

        For p = 0 To measnum - 1
            If pT10CCF = eT10CCF.nOFF Then
                cmd = pMainData(p).CL200.ToString("00") + "1002" + pT10Rng.ToString + "0"
            Else
                cmd = pMainData(p).CL200.ToString("00") + "1003" + pT10Rng.ToString + "0"
            End If

            If Not CmdSend_CL200(cmd, ans, 32) Then Exit Function
            If dumm_ = False Then
                If measnum > 1 Then
                    lbINFO.Text = mes & p.ToString
                End If
                If Not ErrCheck(ans, "02") Then Exit Function
                tmp = Strings.Right(ans, 18)
                tmp = Strings.Left(tmp, 6)
                ret(p) = CSng(Val(Strings.Left(tmp, 5)) * 10 ^ (Val(Strings.Right(tmp, 1)) - 4))
            End If
        Next
        'End T10 Meas

        Return True

    End Function


    ''' <summary>
    ''' Stores the calibration date and time and, for each position, the three coefficients and the
    ''' three brightness readings. Only an exception makes it return False.
    ''' </summary>
    Public Function CalibtoFile() As Boolean
        Dim i As Integer
        Dim p As Integer
        Dim y As String
        Dim m As String
        Dim d As String
        Dim tm As String

        Try
            y = Now.ToString("yyyy")
            m = Now.ToString("MM")
            d = Now.ToString("dd")

            tm = Now.ToString("HH:mm:ss")

            SetMyIniParam(pCalibFile, "CalibDate", "Y", y)
            SetMyIniParam(pCalibFile, "CalibDate", "M", m)
            SetMyIniParam(pCalibFile, "CalibDate", "D", d)
            SetMyIniParam(pCalibFile, "CalibDate", "TIME", tm)

            For i = 0 To 12
                ' Keys start at 1: position 0 is written as P1 and position 12 as P13.
                SetMyIniParam(pCalibFile, "Coef_R", "P" & (i + 1).ToString, CStr(pMainData(i).coef(0)))
                SetMyIniParam(pCalibFile, "Coef_G", "P" & (i + 1).ToString, CStr(pMainData(i).coef(1)))
                SetMyIniParam(pCalibFile, "Coef_B", "P" & (i + 1).ToString, CStr(pMainData(i).coef(2)))
            Next

            For p = 0 To 12
                SetMyIniParam(pCalibFile, "Meas_R", "P" & (p + 1).ToString, CStr(pMainData(p).brt(0)))
                SetMyIniParam(pCalibFile, "Meas_G", "P" & (p + 1).ToString, CStr(pMainData(p).brt(1)))
                SetMyIniParam(pCalibFile, "Meas_B", "P" & (p + 1).ToString, CStr(pMainData(p).brt(2)))

            Next

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    'CL200A function END
    Function READY_PLC() As Boolean
        ' READY_PLC opens the PLC port, sends a fixed command and checks the reply. It returns
        ' True only when all three steps succeed.
        Dim cmd As String
        Dim ans As String
        READY_PLC = False
        lbINFO.Text = "READY PLC..."
        If Not ComOpen_PLC() Then Exit Function
        cmd = "01010B200001"
        ans = ""

        If Not CmdSend_PLC(cmd, ans, 13) Then Exit Function
        If Not ErrCheck_PLC(ans, "01", 1) Then Exit Function

        waitloop(0.175)

        READY_PLC = True
    End Function

    ''' <summary>
    ''' Moves the meter to the station given by measnum, which measData_Manual passes as 1 to 13.
    ''' </summary>
    Function MOVE_PLC(measnum As Integer) As Boolean
        Dim cmd As String
        Dim ans As String
        MOVE_PLC = False
        lbINFO.Text = "MOVE PLC..."
        If Not ComOpen_PLC() Then Exit Function
        ' The station number is sent as two hex digits: 7 becomes 07 and 12 becomes 0C.
        ' ErrCheck_PLC receives the same number along with the reply.
        cmd = "0106100000" & measnum.ToString("X02")
        ans = ""

        If Not CmdSend_PLC(cmd, ans, 17) Then Exit Function
        If Not ErrCheck_PLC(ans, "06", measnum) Then Exit Function

        waitloop(0.175)

        MOVE_PLC = True
    End Function

    ''' <summary>
    ''' Sends a fixed read command and lets ErrCheck_PLC check the reply against the station number.
    ''' measData_Manual polls this until it succeeds.
    ''' </summary>
    Function CONFIRM_PLC(measnum As Integer) As Boolean
        Dim cmd As String
        Dim ans As String
        CONFIRM_PLC = False
        lbINFO.Text = "CONFIRM PLC..."
        If Not ComOpen_PLC() Then Exit Function
        cmd = "010310000002"
        ans = ""

        If Not CmdSend_PLC(cmd, ans, 17) Then Exit Function

        If Not ErrCheck_PLC(ans, "03", measnum) Then Exit Function

        waitloop(0.175)

        CONFIRM_PLC = True
    End Function
#End Region

End Class
