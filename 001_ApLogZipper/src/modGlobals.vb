' Shared helpers for an astronomy tool: degree-based trigonometry and range wrapping,
' hour-angle/declination to altitude/azimuth transforms with a precomputed integer-degree lookup
' table, polar refraction, sexagesimal string formatting, invariant-culture number formatting and
' parsing, work-directory and registry lookups, and ListView styling. Several parts share module
' state. InitQuickAltAzArray fills the lookup table for one site latitude, and QuickCalcAzAlt only
' reads it, so initialization must come first. CheckMaximVersion and CheckCCDSoftVersion write
' their results into public version strings. The Format and Val overloads use g_Cult and report
' failures through g_Logger when one is set.
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports Microsoft.Win32
Imports C1.C1Zip
Imports System.Windows.Forms

Module modGlobals
    Public Const DEGRAD As Double = Math.PI / 180.0            ' Convert degrees to radians
    Public Const RADDEG As Double = 180.0 / Math.PI
    Public Const TWOPI As Double = 2.0 * Math.PI
    Public Const PI05 As Double = Math.PI / 2.0
    Public Const SIDRATE As Double = 1.002737909244            ' ratio of siderial to solar time

    ''' <summary>
    ''' Bounds are inclusive, so this holds HA 0..360 by Dec index 0..180 (Dec -90..+90).
    ''' InitQuickAltAzArray fills HA 0..359 and Dec -90..+90, so only the HA 360 cells stay at Alt 0,
    ''' Az 0.
    ''' </summary>
    Dim _QuickAltAz(360, 180) As AltAz

    ''' <summary>
    ''' One lookup cell, holding altitude and azimuth in degrees exactly as CalcAzAlt returns them.
    ''' </summary>
    Private Structure AltAz
        Dim Alt As Double
        Dim Az As Double
    End Structure

    ''' <summary>
    ''' ANSI Win32 call that writes into a caller-supplied buffer and returns the number of
    ''' characters written, or 0 on failure; GetWindowsDir sizes and trims that buffer.
    ''' </summary>
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    Private Const SEA_LEVEL_PRESSURE_P0 As Double = 101325 ' 101325 Pascals = 101.325 kPa
    Private Const SEA_LEVEL_TEMP As Double = 288.15           ' in Kelvin = 15 degrees C
    Private Const GRAV_CONST As Double = 9.80665            ' m / sec^2
    Private Const TEMP_LAPSE_RATE As Double = 6.5            ' deg K per 1000 meters
    Private Const GAS_CONST As Double = 8.31432             ' J / mol * deg K
    Private Const MOL_WEIGHT_AIR As Double = 28.9644        ' g / mol

    ''' <summary>
    ''' Invariant culture is used by every Format and Val overload here, so numbers are written and
    ''' parsed with '.' as the decimal point regardless of the user's regional settings.
    ''' </summary>
    Public g_Cult As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>
    ''' Filled by CheckMaximVersion from the file version of the registered COM server; stays empty
    ''' if detection fails.
    ''' </summary>
    Public g_sMaximVersion As String = ""
    ''' <summary>
    ''' Filled by CheckCCDSoftVersion in the same way as g_sMaximVersion.
    ''' </summary>
    Public g_sCCDSoftVersion As String = ""
    Public g_sAscomDriver As String = ""
    Public g_sAscomDriverVersion As String = ""
    Public g_sAppVersion As String = "'"
    Public g_sAppName As String = "ApPointMapper"
    ''' <summary>
    ''' Used by the Format and Val overloads to log conversion errors; while it is Nothing the
    ''' logging call throws, and that exception is swallowed.
    ''' </summary>
    Public g_Logger As classLogManager = Nothing
    Public g_sSettingsFile As String = ""
    Public g_Settings As classXmlProxy = Nothing
    Public g_nFitsReadDelayMSecs As Integer = 0

    ''' <summary>
    ''' Used as the application name for the VB registry settings read in GetAPCCSettingsFile.
    ''' </summary>
    Public g_sApccAppName As String = "IxleRel Command Center"

    ''' <summary>
    ''' Wraps hours into 0 &lt;= h &lt; 24 by whole-day steps; for example -1.5 becomes 22.5 and 48
    ''' becomes 0.
    ''' </summary>
    Public Function Range24(ByVal dVal As Double) As Double
        Do While dVal < 0.0 : dVal += 24.0 : Loop
        Do While dVal >= 24.0 : dVal -= 24.0 : Loop

        Return dVal
    End Function

    ''' <summary>
    ''' Wraps into the half-open range -12 &lt; h &lt;= 12, so -12 becomes 12 while 12 is kept.
    ''' </summary>
    Public Function RangeNeg12to12(ByVal dVal As Double) As Double
        Do While dVal <= -12.0 : dVal += 24.0 : Loop
        Do While dVal > 12.0 : dVal -= 24.0 : Loop

        Return dVal
    End Function

    ''' <summary>
    ''' Unlike RangeNeg12to12, both -12 and 12 are left unchanged, so the result lies in the closed
    ''' range -12..12.
    ''' </summary>
    Public Function HourAngle12(ByVal dVal As Double) As Double
        Do While dVal < -12.0 : dVal += 24.0 : Loop
        Do While dVal > 12.0 : dVal -= 24.0 : Loop

        Return dVal
    End Function

    ''' <summary>
    ''' Builds the shared folder under the all-users application data folder and tries to create it.
    ''' If creation fails, a message box is shown and the recheck below returns "" so callers can
    ''' detect the failure.
    ''' </summary>
    Public Function GetAPWorkDir() As String
        ' Return the IxleRel Apps common settings directory

        Dim sInitialAPDir As String

        sInitialAPDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        sInitialAPDir &= "\IxleRel"

        ' See if it exists, and if not, create it
        If Directory.Exists(sInitialAPDir) = False Then
            Try
                System.IO.Directory.CreateDirectory(sInitialAPDir)
            Catch ex As Exception
                MsgBox("Failed to create " & sInitialAPDir & ": " & ex.Message)
            End Try
        End If

        If Directory.Exists(sInitialAPDir) = False Then
            sInitialAPDir = ""
        End If

        Return sInitialAPDir

    End Function

    ''' <summary>
    ''' Unlike GetAPWorkDir and GetAPCCWorkDir, the folder is not checked again after the create
    ''' attempt, so the path is returned even if creation failed.
    ''' </summary>
    Public Function GetAPPMWorkDirDir() As String
        ' Return the IxleRel APPointMapper work directory
        Dim sDir As String

        sDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        sDir &= "\IxleRel\APPointMapper"

        ' See if it exists, and if not, create it
        If Directory.Exists(sDir) = False Then
            Try
                System.IO.Directory.CreateDirectory(sDir)
            Catch ex As Exception
                MsgBox("Failed to create " & sDir & ": " & ex.Message)
            End Try
        End If

        Return sDir


    End Function

    ''' <summary>
    ''' Per-user Documents folder; returns "" when the folder neither exists nor can be created.
    ''' </summary>
    Public Function GetAPCCWorkDir() As String
        ' Return the APCC work directory
        Dim sDir As String

        sDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        sDir &= "\IxleRel\APCC"

        ' See if it exists, and if not, create it
        If Directory.Exists(sDir) = False Then
            Try
                Directory.CreateDirectory(sDir)
            Catch ex As Exception
                MsgBox("Failed to create " & sDir & ": " & ex.Message)
            End Try
        End If

        If Directory.Exists(sDir) = False Then
            sDir = ""
        End If

        Return sDir

    End Function

    ''' <summary>
    ''' Only looks the folder up and never creates it; returns "" when it is absent.
    ''' </summary>
    Public Function GetMyWorkDir() As String
        ' Get the standard ASCOM work directory
        Dim sDir As String

        sDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        sDir &= "\IxleRel\ASCOM"

        If Directory.Exists(sDir) Then Return sDir

        Return ""
    End Function

    ''' <summary>
    ''' Reads the stored settings path from the VB registry settings area; when nothing is stored,
    ''' the default is Settings.apcc in the APCC work folder. That default becomes "\Settings.apcc"
    ''' if GetAPCCWorkDir returns "".
    ''' </summary>
    Public Function GetAPCCSettingsFile() As String
        ' Return the settings for the IxleRel Command Center
        Dim sDir As String
        Dim sCmd As String

        sDir = GetAPCCWorkDir()
        sCmd = GetSetting(g_sApccAppName, "Settings", "SettingsFile", sDir & "\Settings.apcc")

        Return sCmd
    End Function

    ''' <summary>
    ''' No existence check on the file itself; only the folder is created or verified by
    ''' GetAPCCWorkDir.
    ''' </summary>
    Public Function GetAPCCMeridianLimitsFileName() As String
        Return GetAPCCWorkDir() & "\Default.mlm"
    End Function

    ''' <summary>
    ''' Resolves the COM ProgID to its CLSID, then reads the server path from LocalServer32 or,
    ''' failing that, InprocServer32, and takes the file version of that path. A missing ProgID key
    ''' leaves rk as Nothing; the resulting exception is caught and reported as False.
    ''' </summary>
    Public Function CheckMaximVersion() As Boolean
        ' First see if Maxim is present
        Dim rk As RegistryKey
        Dim sAppGuid As String
        Dim sAppValue As String

        Try
            rk = Registry.ClassesRoot.OpenSubKey("Maxim.Application\ClsId", False)
            sAppGuid = rk.GetValue("", "")
            rk.Close()

            If sAppGuid <> "" Then
                rk = Registry.LocalMachine.OpenSubKey("Software\Classes\Clsid\" & sAppGuid & "\LocalServer32", False)
                If rk Is Nothing Then rk = Registry.LocalMachine.OpenSubKey("Software\Classes\Clsid\" & sAppGuid & "\InprocServer32", False)
                If Not (rk Is Nothing) Then
                    sAppValue = rk.GetValue("", "")
                    rk.Close()
                    If sAppValue <> "" Then
                        ' A file without a version resource yields Nothing, which VB compares
                        ' equal to "", so the function falls through to False.
                        g_sMaximVersion = GetFileVersion(sAppValue)
                        If g_sMaximVersion <> "" Then
                            Return True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same registry lookup sequence as CheckMaximVersion, using the CCDSoft camera ProgID and
    ''' storing the result in g_sCCDSoftVersion.
    ''' </summary>
    Public Function CheckCCDSoftVersion() As Boolean
        ' First see if CCDSOFT is present
        Dim rk As RegistryKey
        Dim sAppGuid As String
        Dim sAppValue As String

        Try
            rk = Registry.ClassesRoot.OpenSubKey("CCDSoft.Camera\ClsId", False)
            sAppGuid = rk.GetValue("", "")
            rk.Close()

            If sAppGuid <> "" Then
                rk = Registry.LocalMachine.OpenSubKey("Software\Classes\Clsid\" & sAppGuid & "\LocalServer32", False)
                If rk Is Nothing Then rk = Registry.LocalMachine.OpenSubKey("Software\Classes\Clsid\" & sAppGuid & "\InprocServer32", False)
                If Not (rk Is Nothing) Then
                    sAppValue = rk.GetValue("", "")
                    rk.Close()
                    If sAppValue <> "" Then
                        g_sCCDSoftVersion = GetFileVersion(sAppValue)
                        If g_sCCDSoftVersion <> "" Then
                            Return True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' FileVersionInfo.GetVersionInfo throws for a missing file; both callers catch that and return
    ''' False.
    ''' </summary>
    Public Function GetFileVersion(sFilename As String) As String
        Dim info As FileVersionInfo

        info = FileVersionInfo.GetVersionInfo(sFilename)

        Return info.FileVersion
    End Function

    ''' <summary>
    ''' Drops the runtime-callable wrapper's reference count to zero. Errors, such as passing a
    ''' non-COM object, are ignored, and the caller's variable is cleared in every case because it
    ''' is passed ByRef.
    ''' </summary>
    Public Sub ReleaseCOMObject(ByRef pobj As Object)

        Try
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pobj)
        Catch
        Finally
            pobj = Nothing
        End Try
    End Sub

    Public Function GetWindowsDir() As String
        Dim sWindowsDir As String
        Dim getwd As Long

        sWindowsDir = Space$(250)
        ' The return value is the number of characters copied, so Left$ cuts off the space
        ' padding; a failed call returns 0 and gives "".
        getwd = GetWindowsDirectory(sWindowsDir, 250)
        sWindowsDir = Left$(sWindowsDir, getwd)
        GetWindowsDir = sWindowsDir
    End Function

    Public Function ConvertToRadians(ByVal dDegrees As Double) As Double
        Return dDegrees * Math.PI / 180.0
    End Function

    Public Function ConvertToDegrees(ByVal dRadians As Double) As Double
        Return dRadians / Math.PI * 180.0
    End Function

    Public Function CosD(ByVal dAngleInDegrees As Double) As Double
        Return Math.Cos(ConvertToRadians(dAngleInDegrees))
    End Function

    Public Function SinD(ByVal dAngleInDegrees As Double) As Double
        Return Math.Sin(ConvertToRadians(dAngleInDegrees))
    End Function

    Public Function TanD(ByVal dAngleInDegrees As Double) As Double
        Return Math.Tan(ConvertToRadians(dAngleInDegrees))
    End Function

    Public Function SecD(ByVal dAngleInDegrees As Double) As Double
        Return 1.0 / Math.Cos(ConvertToRadians(dAngleInDegrees))
    End Function

    Public Function ArcSinD(ByVal dValue As Double) As Double
        Return ConvertToDegrees(Math.Asin(dValue))
    End Function

    Public Function ArcCosD(ByVal dValue As Double) As Double
        Return ConvertToDegrees(Math.Acos(dValue))
    End Function

    Public Function ArcTanD(ByVal dValue As Double) As Double
        Return ConvertToDegrees(Math.Atan(dValue))
    End Function

    Public Function ArcTan2D(ByVal dY As Double, ByVal dX As Double) As Double
        Return ConvertToDegrees(Math.Atan2(dY, dX))
    End Function

    Public Function Range360(ByVal dDegrees As Double) As Double
        Do While dDegrees < 0.0 : dDegrees += 360.0 : Loop
        Do While dDegrees >= 360.0 : dDegrees -= 360.0 : Loop

        Return dDegrees
    End Function

    ''' <summary>
    ''' HA is in degrees, with positive values toward the west. Azimuth comes out measured from
    ''' north through east. Example: latitude 45, HA 0, Dec 0 gives Alt 45; ca = 1 and saz = 0, so
    ''' AzRange(0, 90, 0) returns 0, and adding 180 gives Az 180, which is due south.
    ''' </summary>
    Public Sub CalcAzAlt(ByVal dSiteLat As Double, ByVal dHaDegrees As Double, ByVal dDec As Double, ByRef dAz As Double, ByRef dAlt As Double)
        ' All input AND output is in degrees
        Dim ca As Double
        Dim saz As Double
        Dim ch As Double
        Dim sh As Double

        ch = CosD(dSiteLat)
        sh = SinD(dSiteLat)

        ' Standard spherical relation: sin Alt = sin Lat sin Dec + cos Lat cos Dec cos HA.
        dAlt = ArcSinD((sh * SinD(dDec)) + (ch * CosD(dDec) * CosD(dHaDegrees)))
        ' cos(90-Alt) is sin Alt and sin(90-Alt) is cos Alt, so ca is the cosine of the azimuth
        ' measured from south. Its sign picks the quadrant below.
        ca = ((sh * CosD(90.0 - dAlt)) - SinD(dDec)) / (ch * SinD(90.0 - dAlt))

        saz = 0
        Try
            ' saz is tan of the south-based azimuth. Its sign together with the sign of ca selects
            ' which quarter-circle window AzRange folds the arctangent into. Only if this division
            ' throws is the azimuth forced to 90 or 270 by the sign of ca.
            saz = SinD(dHaDegrees) / ((CosD(dHaDegrees) * sh) - (TanD(dDec) * ch))
        Catch ex As Exception
            If ca > 0 Then
                dAz = 90.0
            Else
                dAz = 270.0
            End If
            Return
        End Try

        If (saz >= 0) And (ca >= 0) Then
            dAz = AzRange(0, 90, ArcTanD(saz))
        ElseIf (saz < 0) And (ca >= 0) Then
            dAz = AzRange(270, 360, ArcTanD(saz))
        ElseIf (saz >= 0) And (ca < 0) Then
            dAz = AzRange(180, 270, ArcTanD(saz))
        ElseIf (saz < 0) And (ca < 0) Then
            dAz = AzRange(90, 180, ArcTanD(saz))
        End If

        ' Converts from the south-based angle to north-based azimuth and keeps it in 0..360.
        dAz = dAz + 180
        If dAz >= 360 Then dAz = dAz - 360


    End Sub

    ''' <summary>
    ''' Precomputes 360 x 181 = 65160 CalcAzAlt results on a 1-degree grid for one latitude. The
    ''' table is only valid for the latitude of the most recent call, and it stays all zero until
    ''' this runs.
    ''' </summary>
    Public Sub InitQuickAltAzArray(ByVal dSiteLat As Double)
        Dim nDec As Integer
        Dim dAz As Double
        Dim dAlt As Double
        Dim nHa As Integer

        For nDec = -90 To 90
            For nHa = 0 To 359
                dAz = 0.0
                dAlt = 0.0
                CalcAzAlt(dSiteLat, nHa, nDec, dAz, dAlt)
                _QuickAltAz(nHa, nDec + 90).Alt = dAlt
                _QuickAltAz(nHa, nDec + 90).Az = dAz
            Next
        Next
    End Sub

    ''' <summary>
    ''' Integer degrees only. HA may be -360..359 and is shifted once into 0..359; Dec -90..90 maps
    ''' to row 0..180. Out-of-range indices show a message box and leave dAz and dAlt unchanged.
    ''' </summary>
    Public Sub QuickCalcAzAlt(ByVal nHaDegrees As Integer, ByVal nDec As Integer, ByRef dAz As Double, ByRef dAlt As Double)
        If nHaDegrees < 0 Then nHaDegrees += 360
        nDec += 90

        Try
            dAz = _QuickAltAz(nHaDegrees, nDec).Az
            dAlt = _QuickAltAz(nHaDegrees, nDec).Alt
        Catch ex As Exception
            MsgBox("Error HA=" & CStr(nHaDegrees) & ", Dec=" & CStr(nDec))
        End Try

    End Sub

    ''' <summary>
    ''' RA and LST are in hours. Their difference times 15 gives HA in degrees, with positive values
    ''' meaning the object is west of the meridian.
    ''' </summary>
    Public Sub CalcAzAlt(ByVal dSiteLat As Double, ByVal dRA As Double, ByVal dDec As Double, ByVal dLST As Double, ByRef dAz As Double, ByRef dAlt As Double)
        ' Calculate from the RA/Dec
        Dim dHaDegrees As Double

        ' With RA and LST both in 0..24 h, the difference is within ±360 degrees, so the single
        ' shift below is enough. For example, LST 2 and RA 20 give -270, which becomes 90.
        dHaDegrees = 15.0 * (dLST - dRA)

        If dHaDegrees <= -180.0 Then
            dHaDegrees = 360.0 + dHaDegrees
        ElseIf dHaDegrees >= 180.0 Then
            dHaDegrees -= 360.0
        End If

        CalcAzAlt(dSiteLat, dHaDegrees, dDec, dAz, dAlt)
    End Sub

    ''' <summary>
    ''' Moves an arctangent result, which lies in -90..90, by a half turn into the window
    ''' dLowDeg..dHighDeg. For example, -30 with window 270..360 becomes 150, which is below 270, so
    ''' it ends as 330.
    ''' </summary>
    Private Function AzRange(ByVal dLowDeg As Double, ByVal dHighDeg As Double, ByVal dDegrees As Double) As Double
        dDegrees += 180

        If dDegrees < dLowDeg Then
            dDegrees += 180
        ElseIf dDegrees > dHighDeg Then
            dDegrees -= 180
        End If

        Return dDegrees
    End Function

    ''' <summary>
    ''' Inverse of CalcAzAlt, with azimuth from north through east in degrees; ha comes back in
    ''' hours and dec in degrees. Example: latitude 45, Az 90, Alt 0 gives x 0, y -1, z 0, so ha is
    ''' -6 h and dec is 0.
    ''' </summary>
    Public Sub CalcHaDec(ByVal dSiteLat As Double, ByVal az As Double, ByVal alt As Double, ByRef ha As Double, ByRef dec As Double)
        Dim sAz As Double
        Dim sAlt As Double
        Dim sinAz As Double
        Dim cosAz As Double
        Dim sinAlt As Double
        Dim cosAlt As Double
        Dim sinLat As Double
        Dim cosLat As Double
        Dim sx0 As Double
        Dim sy0 As Double
        Dim sz0 As Double
        Dim r As Double

        sAz = az * DEGRAD
        sAlt = alt * DEGRAD

        sinAz = System.Math.Sin(sAz)
        cosAz = System.Math.Cos(sAz)
        sinAlt = System.Math.Sin(sAlt)
        cosAlt = System.Math.Cos(sAlt)
        sinLat = System.Math.Sin(dSiteLat * DEGRAD)
        cosLat = System.Math.Cos(dSiteLat * DEGRAD)

        ' Normalized local horizontal vector
        sx0 = (-cosAz * cosAlt * sinLat) + (sinAlt * cosLat)
        sy0 = (-sinAz * cosAlt)
        sz0 = (cosAz * cosAlt * cosLat) + (sinAlt * sinLat)

        ' r is the projection of the vector onto the equatorial plane; it is zero only when
        ' pointing at a celestial pole.
        r = Math.Sqrt((sx0 * sx0) + (sy0 * sy0))

        ' At a pole the hour angle is undefined, so 0 is returned. Otherwise the atan2 angle in
        ' degrees is divided by 15 to give hours in -12..12.
        ha = CDbl(IIf((r = 0.0), 0.0, (Math.Atan2(sy0, sx0) * RADDEG) / 15.0))
        dec = Math.Atan2(sz0, r) * RADDEG
    End Sub

    ''' <summary>
    ''' Barometric ratio P/P0 for a linear temperature lapse. The exponent g*M/(R*L) comes to about
    ''' 5.256, and the factors of 1000 in M (g/mol) and L (per km) cancel. At 1000 m the base is 1 -
    ''' 6.5/288.15 = 0.9774, giving a factor of about 0.887.
    ''' </summary>
    Public Function PressureFactor(ByVal dHeightMeters As Double) As Double
        Return (1.0 - ((TEMP_LAPSE_RATE * dHeightMeters / 1000.0) / SEA_LEVEL_TEMP)) ^ ((GRAV_CONST * MOL_WEIGHT_AIR) / (GAS_CONST * TEMP_LAPSE_RATE))
    End Function

    ''' <summary>
    ''' The celestial pole sits at zenith distance 90 - latitude. Pressure is taken as 1000 mb
    ''' scaled by PressureFactor, for example about 887 mb at 1000 m, and the CalculateR result is
    ''' multiplied by 3600.
    ''' </summary>
    Public Function RefractedPoleDeltaInArcSecs(ByVal dSiteLat As Double, ByVal dSiteElevMeters As Double, ByVal dTemperatureC As Double) As Double
        ' Return the refraction offset in arc secs

        Dim dStdAtmP As Double
        Dim dR As Double
        Dim dZ As Double

        ' Calculate the pressure based on site elevation

        dStdAtmP = 1000.0 * PressureFactor(dSiteElevMeters)

        dZ = 90.0 - dSiteLat
        dR = CalculateR(dZ, dStdAtmP, dTemperatureC) * 3600

        Return dR

    End Function
    ''' <summary>
    ''' dZ is a zenith distance in degrees, and refraction scales with pressure over absolute
    ''' temperature. At dZ 0 the arcsine term equals dZ, so the result is 0.
    ''' </summary>
    Public Function CalculateR(ByVal dZ As Double, ByVal dPressureMb As Double, ByVal dTemperatureC As Double) As Double
        ' Calculates refraction in arc minutes

        Dim dR As Double

        dR = dPressureMb / (273 + dTemperatureC)
        dR = dR * (3.430289 * (dZ - ArcSinD(0.9986047 * SinD(0.9967614 * dZ))) - 0.01115929 * dZ)
        dR = dR / 60     ' Cvt to arc min
        Return dR
    End Function

    ''' <summary>
    ''' Odd-indexed rows get a light green background and even rows white. BeginUpdate and EndUpdate
    ''' batch the repaint.
    ''' </summary>
    Public Sub AlternateRowColors(ByVal lvw As ListView)
        Dim i As Integer
        Dim clrMine As Color = Color.FromArgb(240, 255, 240)

        lvw.BeginUpdate()

        For i = 0 To lvw.Items.Count - 1
            If (i Mod 2) = 1 Then
                lvw.Items(i).BackColor = clrMine
            Else
                lvw.Items(i).BackColor = Color.White
            End If
        Next

        lvw.EndUpdate()
        lvw.Refresh()
    End Sub

    ''' <summary>
    ''' Uses the same odd/even rule as AlternateRowColors but a slightly darker green, and colours
    ''' each subitem of the last row. An empty list is left untouched.
    ''' </summary>
    Public Sub SetLastRowColor(ByVal lvw As ListView)
        ' Set the color of the last row to lighter
        Dim nIndex As Integer
        Dim clrMine As Color = Color.FromArgb(230, 255, 230)
        Dim itm As ListViewItem

        nIndex = lvw.Items.Count - 1

        If nIndex < 0 Then Return

        itm = lvw.Items(nIndex)

        For i = 0 To itm.SubItems.Count - 1
            If (nIndex Mod 2) = 1 Then
                itm.SubItems(i).BackColor = clrMine
            Else
                itm.SubItems(i).BackColor = Color.White
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Each column is widened to its widest text, header or cell, as measured with the control's
    ''' font, plus 10 pixels; the first column gets 20 more. Every item needs at least as many
    ''' subitems as there are columns, or the indexing throws.
    ''' </summary>
    Public Sub AutoSizeListViewColumns(ByVal lvw As ListView)
        Dim picControl As Graphics
        Dim size As SizeF
        Dim nItmWidth As Integer
        Dim nWidth As Integer
        Dim i As Integer
        Dim nIndex As Integer
        Dim itm As ListViewItem

        ' The graphics object is created from the control's window handle, so the measurements
        ' match the control's rendering; it is disposed after the loop.
        picControl = Graphics.FromHwnd(lvw.Handle)

        ' Size each column to its widest text
        nWidth = 10
        i = 0
        lvw.BeginUpdate()
        For i = 0 To lvw.Columns.Count - 1
            size = picControl.MeasureString(lvw.Columns(i).Text, lvw.Font)
            nItmWidth = CInt(size.Width)
            For nIndex = 0 To lvw.Items.Count - 1
                itm = lvw.Items(nIndex)
                size = picControl.MeasureString(itm.SubItems(i).Text, lvw.Font)
                If size.Width > nItmWidth Then
                    nItmWidth = CInt(size.Width)
                End If
            Next nIndex

            ' Set the column width
            lvw.Columns(i).Width = nItmWidth + nWidth
            If i = 0 Then
                lvw.Columns(i).Width = lvw.Columns(i).Width + 20
            End If
        Next i
        lvw.EndUpdate()
        picControl.Dispose()
        lvw.Refresh()
    End Sub

    ' Convert degrees into a DMS string
    Public Function DecToDMS(ByVal dVal As Double) As String
        Dim sTemp As String
        Dim nDeg As Integer
        Dim nTmp As Integer

        ' A sign is always written, "+" for zero or positive. Example: -12.5 gives "-12 30 00.00",
        ' with degrees truncated and minutes floored after the sign is removed.
        If dVal >= 0 Then
            sTemp = "+"
        Else
            sTemp = "-"
            dVal = dVal * -1
        End If

        nDeg = CInt(Fix(dVal))
        sTemp = sTemp & Format(nDeg, "00")
        dVal = dVal - nDeg
        dVal = dVal * 60.0

        nTmp = CInt(Int(dVal))
        sTemp = sTemp & " " & Format(nTmp, "00")
        dVal = dVal - nTmp
        dVal = dVal * 60.0

        sTemp = sTemp & " " & Format(dVal, "00.00")

        DecToDMS = sTemp
    End Function

    ''' <summary>
    ''' Same breakdown as DecToDMS, but positive values get no sign. For example, 5.25 gives "05 15
    ''' 00.00".
    ''' </summary>
    Public Function DecToHMS(ByVal dVal As Double) As String
        ' Convert a HA to a string HH MM SS.SS

        Dim sTemp As String
        Dim nDeg As Integer
        Dim nTmp As Integer

        sTemp = ""
        If dVal < 0 Then
            sTemp = "-"
            dVal = -1.0 * dVal
        End If

        nDeg = CInt(Fix(dVal))
        sTemp &= Format(nDeg, "00")

        dVal -= nDeg
        dVal *= 60.0

        nTmp = CInt(Int(dVal))
        sTemp &= " " & Format(nTmp, "00")

        dVal -= nTmp
        dVal *= 60.0

        sTemp &= " " & Format(dVal, "00.00")

        DecToHMS = sTemp
    End Function

    ' Convert RA to a string
    Public Function HmsToString(ByVal dRa As Double, Optional ByVal bRoundToArcSec As Boolean = False) As String
        Dim sTemp As String
        Dim nHr As Integer
        Dim nMin As Integer
        Dim nSec As Double
        Dim nSec2 As Integer

        sTemp = ""
        If dRa < 0 Then
            dRa = -1.0 * dRa
            sTemp = "-"
        End If

        ' Hours wrap modulo 24, and minutes and seconds come from the fractional hour. Seconds are
        ' printed with one decimal unless rounding to whole seconds is requested.
        nHr = Int(dRa Mod 24)
        nMin = Int((dRa - Int(dRa)) * 60.0)
        nSec = ((dRa - Int(dRa)) * 3600.0) Mod 60
        If Not bRoundToArcSec Then
            HmsToString = sTemp & Format(nHr, "00") & "h " + Format(nMin, "00") + "m " + Format(nSec, "00.0") + "s"
        Else
            ' Rounding can reach 60 seconds and must carry. Example: 23.99999 h has 59.964 s,
            ' which rounds to 60, so minutes and then hours roll over and the output is "00h 00m
            ' 00s".
            nSec2 = CInt(nSec)
            If nSec2 = 60 Then
                nSec2 = 0
                nMin += 1
                If nMin = 60 Then
                    nMin = 0
                    nHr += 1
                    If nHr = 24 Then nHr = 0
                End If
            End If
            HmsToString = sTemp & Format(nHr, "00") & "h " + Format(nMin, "00") + "m " + Format(nSec2, "00") + "s"
        End If
    End Function

    ''' <summary>
    ''' The fractional part is rounded to whole arcseconds before splitting. For example, 10.99999
    ''' gives 3599.964, which rounds to 3600 and carries to "11° 00' 00\"". Chr(176) is the degree
    ''' sign.
    ''' </summary>
    Public Function DegToString(ByVal dDec As Double) As String
        Dim sTemp As String
        Dim nDeg As Integer
        Dim nMin As Integer
        Dim nSec As Integer
        Dim nArcSec As Integer


        sTemp = ""
        If dDec < 0 Then
            dDec = -1.0 * dDec
            sTemp = "-"
        End If

        nDeg = Int(dDec)
        nArcSec = CInt((dDec - Int(dDec)) * 3600.0)
        If nArcSec = 3600 Then nArcSec -= 3600 : nDeg += 1

        nMin = CInt(Int(nArcSec / 60.0))

        nSec = (nArcSec Mod 60) Mod 60

        DegToString = sTemp & Format(nDeg, "00") & Chr(176) + " " + Format(nMin, "00") + "' " + Format(nSec, "00") + """"
    End Function

    ''' <summary>
    ''' Inclusive tolerance test; a difference equal to dMaxDifference counts as within range.
    ''' </summary>
    Public Function Range(ByVal dVal1 As Double, ByVal dVal2 As Double, ByVal dMaxDifference As Double) As Boolean
        ' make sure that dVal1 and dVal2 are within dMaxDifference of each other
        If Math.Abs(dVal1 - dVal2) <= dMaxDifference Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Zero-pad patterns of one to four digits become the .NET "D" formats, so 7 with "00" gives
    ''' "07". Any other string is passed to ToString as is; a format error is logged and returns
    ''' "Error". Unqualified Format calls in this module resolve to these overloads.
    ''' </summary>
    Public Function Format(ByVal nNumber As Integer, Optional ByVal sFormat As String = "0") As String
        ' Format a number in a standard format
        ' "0" = D
        ' "00" = D2

        Select Case sFormat
            Case "0" : sFormat = "D"
            Case "00" : sFormat = "D2"
            Case "000" : sFormat = "D3"
            Case "0000" : sFormat = "D4"
        End Select

        Try
            Return nNumber.ToString(sFormat, g_Cult)
        Catch ex As Exception
            Try
                g_Logger.WriteLogFile(classLogManager.LogLevel.LogException, 0, "Format Integer", "Exception converting Integer with format " & sFormat & ". " & ex.Message)
            Catch ex2 As Exception
            End Try
            Return "Error"
        End Try
    End Function

    Public Function Format(ByVal dDouble As Double, ByVal sFormat As String) As String
        ' Format a number in a standard format
        ' "0" = F
        ' "00" = F2
        ' Also 0.000, 0.0000

        Select Case sFormat
            ' Standard "F" with invariant culture uses two decimals, so "0" yields for example
            ' "3.14" rather than a whole number.
            Case "0" : sFormat = "F"
            ' CInt rounds half to even, so 2.5 gives "02" and 3.5 gives "04".
            Case "00" : Return Format(CInt(dDouble), "00")
            Case "0.0" : sFormat = "F1"
            Case "0.00" : sFormat = "F2"
            ' These patterns are not mapped to a standard format and are used directly as custom
            ' .NET format strings.
            Case "00.00"
            Case "00.000"
            Case "0.000" : sFormat = "F3"
            Case "0.0000" : sFormat = "F4"
            Case "0.00000" : sFormat = "F5"
            Case "0.000000" : sFormat = "F6"
        End Select

        Try
            Return dDouble.ToString(sFormat, g_Cult)
        Catch ex As Exception
            Try
                g_Logger.WriteLogFile(classLogManager.LogLevel.LogException, 0, "Format Double", "Exception converting Double with format " & sFormat & ". " & ex.Message)
            Catch ex2 As Exception
            End Try
            Return "Error"
        End Try
    End Function

    ''' <summary>
    ''' Identity overload so string arguments pass through Format calls unchanged.
    ''' </summary>
    Public Function Format(ByVal sString As String) As String
        Return sString
    End Function

    ''' <summary>
    ''' An empty string, or Nothing since VB compares it equal to "", gives 0. A parse failure is
    ''' logged and also returns 0, so callers cannot tell a bad string from a real zero.
    ''' </summary>
    Public Function Val(ByVal sString As String) As Double
        Dim dVal As Double

        If sString = "" Then Return 0.0

        Try
            dVal = Double.Parse(sString, g_Cult)
        Catch ex As Exception
            Try
                g_Logger.WriteLogFile(classLogManager.LogLevel.LogException, 0, "Val", "Exception converting String to Double. String='" & sString & "'. " & vbCrLf & ex.Message)
            Catch ex2 As Exception
            End Try
        End Try

        Return dVal
    End Function

    ''' <summary>
    ''' Returns True and writes dVal only when parsing succeeds; on empty or invalid input dVal
    ''' keeps its previous value.
    ''' </summary>
    Public Function ValCheck(ByVal sString As String, ByRef dVal As Double) As Boolean
        If sString = "" Then Return False

        Try
            dVal = Double.Parse(sString, g_Cult)
            Return True
        Catch ex As Exception
            Try
            Catch ex2 As Exception
            End Try
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Same parsing as Val, but parse exceptions propagate to the caller instead of being logged.
    ''' </summary>
    Public Function ValNoEx(ByVal sString As String) As Double
        If sString = "" Then Return 0.0

        Return Double.Parse(sString, g_Cult)
    End Function

    ''' <summary>
    ''' Both separators are accepted, so "C:\a/b.txt" gives "b.txt"; a path ending in a separator
    ''' gives "".
    ''' </summary>
    Public Function StripFileName(ByVal filename As String) As String
        ' remove anything up to and including the last \ or /
        Dim chSeps() As Char
        Dim sParts() As String

        If filename = "" Then Return ""

        chSeps = New Char(1) {"\"c, "/"c}

        sParts = filename.Split(chSeps)

        Return sParts(sParts.Length - 1)
    End Function

    ''' <summary>
    ''' Holds an angle both as a signed decimal Value and as sign plus unsigned Degrees, Minutes and
    ''' Seconds; the two Convert methods copy one form into the other.
    ''' </summary>
    Public Class classDegMinSec
        Public Positive As Boolean
        Public Degrees As Integer
        Public Minutes As Integer
        Public Seconds As Double
        Public Value As Double

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The parts are treated as magnitudes with the sign held separately. For example, 12, 30
        ''' and 0 with Positive False give -12.5.
        ''' </summary>
        Public Sub ConvertToValue()
            Value = Degrees + (Minutes / 60.0) + (Seconds / 3600.0)
            If Positive = False Then Value *= -1.0
        End Sub

        Public Sub ConvertFromValue()
            Dim dVal As Double

            dVal = Value
            If dVal < 0.0 Then
                Positive = False
                dVal *= -1.0
            Else
                Positive = True
            End If

            Degrees = CInt(Int(dVal))
            dVal -= Degrees
            dVal *= 60.0

            Minutes = CInt(Int(dVal))
            dVal -= Minutes
            ' Seconds are rounded to 0.1, which can produce 60.0. For example, 10.99999 gives 10,
            ' 59 and 59.964, which rounds to 60 and carries below.
            Seconds = Math.Round(dVal * 60.0, 1)

            ' The carry can raise Degrees past any range limit; Degrees itself is not wrapped.
            If Seconds >= 60 Then
                Seconds = 0
                Minutes += 1
                If Minutes >= 60 Then
                    Minutes = 0
                    Degrees += 1
                End If
            End If
        End Sub
    End Class

End Module
