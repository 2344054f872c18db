Imports OpenNETCF.Win32
Imports System.Globalization
Imports System.Math


''' <summary>
''' Tracks a satellite for one observer: it keeps the observer settings in the registry, loads one
''' two-line element set, and from it computes the satellite's position and velocity, the sun's
''' direction, azimuth, elevation, range rate and eclipse state. All routines share module-level
''' scalars and arrays and pass no objects, so the order of calls matters. Read_Registry and
''' ReadElements must run first, because they set the epoch values (DE, TES, A0, N0, GHAE and the
''' rest). PROCinit_obs sets Obs and ObsU once for the observer, and ProcessTime supplies Dn and TN.
''' PROCsunvec, PROCsatvec, PROCrangevec and PROCecl_test then fill Sun, Sat, AZ/EL/RR and ECLS for
''' that moment.
''' </summary>
Module Module1


    ''' <summary>
    ''' Windows CE call that resets the device's idle timer, so the device does not suspend while
    ''' tracking.
    ''' </summary>
    Public Declare Sub SystemIdleTimerReset Lib "Coredll" Alias "SystemIdleTimerReset" ()

    ''' <summary>
    ''' Read_Registry and Write_Registry both open this key under HKEY_LOCAL_MACHINE, creating it if
    ''' it is absent.
    ''' </summary>
    Public Const keyName As String = "Software\QUALAVO\Settings"

    ''' <summary>
    ''' Each registry routine reopens this handle and closes it before returning, so it is not
    ''' usable between calls.
    ''' </summary>
    Friend registrykey As OpenNETCF.Win32.RegistryKey
    Public Const PI As Single = 3.14159265
    ''' <summary>
    ''' FNday and the two date formatters use this as the average year length, for example Int(1994
    ''' * 365.25) = 728308.
    ''' </summary>
    Public Const YM As Single = 365.25 'Julian year period
    Public Const YT As Single = 365.2422
    ''' <summary>
    ''' Radians a day that MRSE and the sun longitude LAMS advance by.
    ''' </summary>
    Public Const WW As Single = 2.0 * PI / YT
    Public Const WE As Single = 6.3003883
    Public Const W0 As Single = 0.00007292116
    Public Const RE As Single = 6378.14 'equatorial radius
    Public Const FL As Single = 1.0 / 298.257818 'flattening
    Public Const GM As Integer = 398600 'gravitational constant
    Public Const J2 As Single = 1.08263 * 0.001 'second zonal coefficient
    Public Const YG As Short = 1995 'new Gregorian year
    Public Const G0 As Single = 99.1901 'equinox reference
    Public Const MAS0 As Single = 356.34094 'mean anomaly for sun at YG
    Public Const MASD As Single = 0.01720197
    Public Const CNS As Single = 0.917478 'cos(Eps)
    Public Const SNS As Single = 0.397787 'sin(Eps)
    Public Const EQC1 As Single = 0.03342127054929733
    Public Const EQC2 As Single = 0.0003490000090096146
    Public Const EQC3 As Single = 0.000005060000148660038
    Public Const plat As Single = 1.37183
    Public Const plon As Single = 5.03702
    ''' <summary>
    ''' Unit vector in inertial axes, set by PROCsunvec.
    ''' </summary>
    Public Sun(2) As Single 'sun vector
    Public Sung(2) As Single
    Public Sunl(2) As Single
    ''' <summary>
    ''' Unit vector in the orbit plane. Its length is restored by RSat in PROCr_az_el_sq.
    ''' </summary>
    Public Satp(2) As Single 'satellite vector
    Public Sat(2) As Single
    Public Satg(2) As Single
    Public U(2) As Single 'unit/temporary vector
    Public V(2) As Single
    ''' <summary>
    ''' Plane-to-inertial rotation built by PROCplane. PROCptoc applies A, while PROCctop and
    ''' PROCceltopl apply its transpose.
    ''' </summary>
    Public A(2, 2) As Single 'Euler mx
    ''' <summary>
    ''' PROCplane fills these with the three single-axis rotations whose product it writes out
    ''' directly into A.
    ''' </summary>
    Public W(2, 2), i(2, 2), Q(2, 2) As Single
    ''' <summary>
    ''' FNghaa sets only the z-axis rotation entries, so the other four entries keep their default
    ''' zero.
    ''' </summary>
    Public G(2, 2) As Single 'inertial to greenwich matrix
    ''' <summary>
    ''' Rows are the observer's north, east and up unit vectors in Greenwich axes, set by
    ''' PROCinit_obs.
    ''' </summary>
    Public ObsU(2, 2) As Single 'geocentric/geodetic matrix
    Public E(2, 2) As Single 'geodetic to southpole mx
    Public Attp(2) As Single 'attitude vector
    Public Att(2) As Single
    Public Antp(2) As Single 'antenna vector
    Public Ant(2) As Single
    Public Antg(2) As Single
    Public Vsatp(2) As Single 'velocity vector
    Public Vsat(2) As Single
    Public Vsatg(2) As Single
    Public Vobs(2) As Single 'observer velocity
    Public MP(2) As Single 'area centre position
    Public Obs(2) As Single 'observer vector
    Public Rl(2) As Single 'topocentric range
    Public S(2) As Single 'sun-sat vector
    Public R(2) As Single 'sat-obs vector
    ''' <summary>
    ''' Holds 257 entries, indexed 0 to 256.
    ''' </summary>
    Public LatGrid(256) As Single
    Public LonGrid(256) As Single

    Public TES As Double
    Public MMS As Double
    Public YES As Single
    Public INCS As Single
    Public RAS As Single
    Public ECS As Single
    Public WPS As Single
    Public MAS As Single
    Public RVS As Single
    Public A0 As Single
    Public M2 As Single
    Public M3 As Single
    Public M As Single
    Public Y As Single
    Public TS As Single
    Public EC2 As Single
    Public B0 As Single
    Public SI As Single
    Public CI As Single
    Public PC As Single
    Public QD As Single
    Public WD As Single
    Public N0 As Single
    Public DE As Single
    Public SatName As String
    Public TZ As String
    Public RSat As String
    Public SSscale As Single
    Public Trial As Boolean

    Public MNL As Single
    Public MNU As Single
    Public TN As Single
    Public TNL As Single
    Public EL As Single
    Public AZ As Single
    Public SQ As Single
    Public RR As Single
    Public RS As Single
    Public QS As Single
    Public WS As Single
    Public ALON As Single
    Public ALAT As Single
    Public SAZ As Single
    Public SEL As Single
    Public SLON As Single
    Public SLAT As Single
    Public ILL As Single
    Public SSA As Single
    Public RAAN As Single
    Public DR As Single
    Public MZ As Single
    Public RN As Single
    Public EA As Single
    Public LO As Single
    Public LA As Single
    Public HT As Single
    Public Map180 As Boolean
    Public RegVer As Boolean
    Public Dn As Single
    Public Dnl As Single
    Public Sdec As Single
    Public Sra As Single
    Public Mode As Single
    Public MAnow As Single
    Public MRSE As Single
    Public MASE As Single
    Public GHAE As Single
    Public UMD As Single
    'Obs PAram
    Public SA As Single
    Public PathName As String
    Public StrTimel As String
    Public StrTimeu As String
    Public StrDatel As String
    Public StrDateu As String
    Public DateStr As String
    Public OldDate As String
    Public RegNo As String
    Public RegName As String
    Public OLDAZ As Single
    Public OLDEL As Single
    Public OLDRR As Single
    Public HGT As Single
    Public SRR As Single
    Public DayNo As Integer
    Public OldDayNo As Integer
    Public HGrid As Integer
    Public VGrid As Integer
    Public NoPts As Integer
    Public TimeOffset As Integer
    Public BeacFreq As Single
    Public Observer As Single
    Public ObsvLat As Single
    Public ObsvLon As Single
    Public ObsvHt As Single
    Public RangeFactor As Single
    Public DopCor As Single
    Public CorFreq As Single
    Public DLON As Single
    Public DLAT As Single
    Public TNF As Single
    Public DNF As Single
    Public TNA As Single
    Public DNA As Single
    Public ShortDateStr As String
    Public BeacMode As String
    Public OldSatName As String
    Public SetSav As Boolean
    Public LocalTime As Boolean
    Public myImage As Bitmap
    Public ObsvLoc As String
    Public MDS As String
    Public ECLS As String
    Public Yr As Integer
    Public Mt As Integer
    Public Yrl As Integer
    Public Mtl As Integer
    Public MinU As Integer
    Public MinL As Integer
    Public Sec As Integer
    Public Dyl As Integer
    Public Hrl As Integer
    Public Dyu As Integer
    Public Hru As Integer
    Public MinEl As Integer
    ''' <summary>
    ''' Loads the observer settings, or falls back to built-in defaults, and sets Trial from the age
    ''' of the stored Timestamp.
    ''' </summary>
    Public Sub Read_Registry()

        Dim RegTime As String
        Dim DteRegTime As DateTime
        Dim DteToday As DateTime
        Dim tspPeriod As Long
        Dim nfi As NumberFormatInfo

        ' A fixed en-US format keeps the decimal point as '.', whatever the device culture.
        ' Write_Registry uses the same format, so the values round-trip.
        nfi = (New CultureInfo("en-US", False)).NumberFormat


        registrykey = Registry.LocalMachine.CreateSubKey(keyName)

        ' On a fresh key only Timestamp is written, and the defaults are not saved until
        ' Write_Registry runs.
        If registrykey.ValueCount = 0 Then
            RegTime = DateTime.Now.ToShortDateString
            registrykey.SetValue("Timestamp", RegTime)
            ObsvLoc = "Unregistered"
            ObsvLat = -43.18
            ObsvLon = 172.28
            ObsvHt = 90.0
            RegNo = "0000"
            SatName = "AO-07"
            MinEl = 1
            LocalTime = False
        Else
            ' Missing values come back as Nothing. The string ones stay Nothing, and the numeric
            ' conversions give 0.
            RegTime = CType(registrykey.GetValue("Timestamp"), String)
            ObsvLoc = CType(registrykey.GetValue("Obs"), String)
            ObsvLat = Convert.ToSingle(CType(registrykey.GetValue("Lat"), String), nfi)
            ObsvLon = Convert.ToSingle(CType(registrykey.GetValue("Lon"), String), nfi)
            ObsvHt = Convert.ToSingle(CType(registrykey.GetValue("Hgt"), String), nfi)
            RegNo = CType(registrykey.GetValue("Reg"), String)
            SatName = CType(registrykey.GetValue("Sat"), String)
            MinEl = CType(registrykey.GetValue("MinEl"), Integer)
            LocalTime = CType(registrykey.GetValue("LclTime"), Boolean)
        End If
        registrykey.Close()

        ' Covers a key that holds Timestamp but no Obs, for example after a first run in which
        ' Write_Registry never ran.
        If ObsvLoc = Nothing Then
            ObsvLoc = "Unregistered"
            ObsvLat = -43.18
            ObsvLon = 172.28
            ObsvHt = 90.0
            RegNo = "0000"
            SatName = "AO-07"
            MinEl = 1
            LocalTime = False
        End If

        ' The timestamp was stored as the device's short-date text at 206 and is parsed back here.
        DteRegTime = Convert.ToDateTime(RegTime)
        DteToday = Date.Parse(Now)
        ' DateDiff with "D" counts the day boundaries crossed between the two dates.
        tspPeriod = DateDiff("D", DteRegTime, DteToday)

        ' More than seven days since the timestamp gives False. Seven days or fewer gives True, so
        ' a difference of 8 gives False.
        If tspPeriod > 7 Then
            Trial = False
        Else
            Trial = True
        End If

    End Sub

    ''' <summary>
    ''' Saves every setting as a string. MinEl and LclTime are turned back into numbers and flags by
    ''' the CType calls in Read_Registry.
    ''' </summary>
    Public Sub Write_Registry()

        Dim nfi As NumberFormatInfo

        nfi = (New CultureInfo("en-US", False)).NumberFormat

        registrykey = Registry.LocalMachine.CreateSubKey(keyName) 'Create sub key

        registrykey.SetValue("Obs", ObsvLoc)
        registrykey.SetValue("Lat", Convert.ToString(ObsvLat, nfi))
        registrykey.SetValue("Lon", Convert.ToString(ObsvLon, nfi))
        registrykey.SetValue("Hgt", Convert.ToString(ObsvHt, nfi))
        registrykey.SetValue("Reg", RegNo)
        registrykey.SetValue("Sat", SatName)
        registrykey.SetValue("MinEl", CStr(MinEl))
        ' CStr gives "True" or "False", which CType(..., Boolean) reads back at 225.
        registrykey.SetValue("LclTime", CStr(LocalTime))
        registrykey.Close()

    End Sub

    ''' <summary>
    ''' Reads SatName's two-line element set from nasa.txt in the program's folder (PathName) and
    ''' derives what the PROC routines read. A missing file or name is said in a message box, and
    ''' then nothing is computed.
    ''' </summary>
    Public Function ReadElements() As Boolean

        Dim FileName As String
        Dim Lines() As String
        Dim L1, L2 As String
        Dim X As Integer
        Dim YE, TEG As Single
        Dim DayE As Double

        FileName = System.IO.Path.Combine(PathName, "nasa.txt")
        If Not System.IO.File.Exists(FileName) Then
            MsgBox("Elements file " & FileName & " not found", , "Elements")
            Return False
        End If
        Lines = System.IO.File.ReadAllLines(FileName)
        X = 0
        ' Looks for a line whose trimmed text equals SatName and that has two lines after it. A
        ' name found only in the last two lines therefore counts as not found.
        While X + 2 < Lines.Length AndAlso Trim(Lines(X)) <> SatName
            X = X + 1
        End While
        If X + 2 >= Lines.Length Then
            MsgBox(SatName & " is not in " & FileName, , "Elements")
            Return False
        End If
        L1 = Lines(X + 1)
        L2 = Lines(X + 2)

        YE = Val(Mid(L1, 19, 2)) 'epoch year
        If YE < 57 Then YE = YE + 2000 Else YE = YE + 1900
        DayE = Val(Mid(L1, 21, 12)) 'epoch day of year
        ' DE is the day number of day 0 of the epoch year plus the whole days. TES keeps the
        ' fraction of the day.
        DE = FNday(YE, 1, 0) + Int(DayE)
        TES = DayE - Int(DayE)
        M2 = 2 * PI * Val(Mid(L1, 34, 10)) 'first derivative term
        ' Rebuilds a field with an implied decimal point from its sign column, five digits and an
        ' exponent. For example, " 12345-3" becomes Val(" 0.12345") * 10 ^ -3 = 1.2345E-4, which
        ' is then multiplied by 2π.
        M3 = 2 * PI * Val(Mid(L1, 45, 1) & "0." & Mid(L1, 46, 5)) * 10 ^ Val(Mid(L1, 51, 2))
        INCS = RAD(Val(Mid(L2, 9, 8)))
        RAS = RAD(Val(Mid(L2, 18, 8)))
        ' The field has an implied leading decimal point, so "0012345" gives 0.0012345.
        ECS = Val("0." & Mid(L2, 27, 7))
        WPS = RAD(Val(Mid(L2, 35, 8)))
        MAS = RAD(Val(Mid(L2, 44, 8)))
        MMS = 2 * PI * Val(Mid(L2, 53, 11)) 'radians a day
        RVS = Val(Mid(L2, 64, 5)) 'orbit number at epoch

        EC2 = Sqrt(1 - ECS * ECS)
        N0 = MMS / 86400 'radians a second
        ' Cube root of GM / n² gives the axis in km. For example, 14 revolutions a day gives N0 ≈
        ' 1.018E-3 rad/s and A0 ≈ 7270 km.
        A0 = (GM / N0 / N0) ^ (1 / 3) 'semi-major axis
        B0 = A0 * EC2
        ' Multiplying by MMS makes PC, QD and WD rates in radians a day. PROCplane multiplies them
        ' by TS days.
        PC = 1.5 * J2 * (RE * A0 / B0 / B0) ^ 2 * MMS 'precession constant
        QD = -PC * Cos(INCS) 'node precession
        ' WD is zero when 5cos²i = 1, that is when the inclination is about 63.4°.
        WD = PC * (5 * Cos(INCS) ^ 2 - 1) / 2 'perigee precession

        ' Days from FNday(YG, 1, 0) to the epoch. GHAE, MRSE and MASE below are the angles at the
        ' epoch, which later routines advance by TS.
        TEG = DE - FNday(YG, 1, 0) + TES 'days since YG
        GHAE = RAD(G0) + TEG * WE
        MRSE = RAD(G0) + TEG * WW + PI
        MASE = RAD(MAS0) + MASD * TEG
        Return True

    End Function

    ''' <summary>
    ''' Seeding Rnd with a negative number restarts the same random sequence, so the same name
    ''' always gives the same code. Each character is XORed with the next 0-255 value from that
    ''' sequence.
    ''' </summary>
    Public Function GenerateRegCode(ByRef RegName As String) As String

        Dim X As Integer
        Dim CipherKey As Integer = 54321
        Dim CipherText(0) As String
        Dim HashedKey As Integer

        ' In VB, comparing to Nothing treats Nothing and "" alike, so an empty name also returns
        ' "INVALID".
        If RegName = Nothing Then
            Return "INVALID"
        End If
        Call Rnd(-CipherKey)

        For X = 1 To Len(RegName)
            Dim PlainText As Integer = Asc(Mid(RegName, X, 1))
            HashedKey = Int(256 * Rnd())
            PlainText = PlainText Xor HashedKey

            ' The bounds are exclusive, so the values 65, 90, 97 and 122 are written out as
            ' numbers rather than letters.
            If PlainText > 97 And PlainText < 122 Or _
            PlainText > 65 And PlainText < 90 Then 'This converts valid characters to their text equivalent
                CipherText(UBound(CipherText)) = Chr(PlainText)
            Else  'If PlainText is not a valid character it's left as an integer
                CipherText(UBound(CipherText)) = CStr(PlainText)
            End If

            ' The array always ends with one unfilled slot, which Join adds as an empty string.
            ReDim Preserve CipherText(UBound(CipherText) + 1)
        Next

        CipherText(0) = Join(CipherText, Nothing)

        While (InStr(1, CipherText(0), " "))
            CipherText(0) = Replace(CipherText(0), " ", Nothing)
        End While

        Return CipherText(0)

    End Function

    Public Function DEG(ByRef x As Single) As Single

        DEG = 180.0 * x / PI 'degrees (0-360)

    End Function

    Function RAD(ByRef Angle As Single) As Single

        RAD = Angle * PI / 180.0 'degrees to radians

    End Function

    ''' <summary>
    ''' Day number counted from a March-based year: January and February count as months 13 and 14
    ''' of the year before. FNday(1995, 1, 0) gives Int(1994 × 365.25) + Int(14 × 30.6) + 0 - 428 =
    ''' 728308 + 428 - 428 = 728308.
    ''' </summary>
    Function FNday(ByRef Y As Single, ByRef M As Single, ByRef D As Single) As Single

        Dim Mx As Single
        Dim Yx As Single
        Dim Dx As Single

        Yx = Y
        Mx = M
        Dx = D
        If Mx <= 2 Then
            Yx = Yx - 1
            Mx = Mx + 12
        End If
        FNday = Int(Yx * YM) + Int((Mx + 1) * 30.6) + Dx - 428.0

    End Function

    ''' <summary>
    ''' Sets the shared TS. GH is not reduced modulo 2π. G becomes the rotation by -GH about z, and
    ''' callers such as PROCr_az_el_sq rely on G rather than on the return value.
    ''' </summary>
    Function FNghaa(ByRef DN As Single, ByRef TN As Single) As Single

        Dim CG As Single
        Dim SG As Single
        Dim GH As Single

        TS = DN - DE + (TN - TES) 'time since epoch
        GH = GHAE + WE * TS 'GHA(TS)
        CG = Cos(-GH)
        SG = Sin(-GH)
        G(2, 2) = 1
        G(0, 0) = CG
        G(0, 1) = -SG
        G(1, 0) = SG
        G(1, 1) = CG
        FNghaa = GH

    End Function

    ''' <summary>
    ''' Arccos written with Atan. At x = 1 the division gives -Infinity, and the result is -π/2 +
    ''' π/2 = 0. At x = -1 the result is π. Beyond ±1, Sqrt of a negative gives NaN.
    ''' </summary>
    Function FNACS(ByRef x As Single) As Single 'ArcCos

        FNACS = Atan(-x / Sqrt(-x * x + 1)) + 2 * Atan(1)

    End Function

    ''' <summary>
    ''' A two-argument arctangent returning 0 to 2π. For example, (-1, -1) gives π/4 + π = 5π/4, and
    ''' (-1, 1) gives -π/4 + 2π = 7π/4. (0, 0) gives 0.
    ''' </summary>
    Function FNatn(ByRef Y As Single, ByRef X As Single) As Single

        If X <> 0 Then
            FNatn = Atan(Y / X)
        Else
            FNatn = PI / 2 * Sign(Y)
        End If
        If X < 0 Then FNatn = FNatn + PI 'Th*ta in correct range
        If FNatn < 0 Then FNatn = FNatn + 2 * PI 'shift into 0-2PI range

    End Function

    Function FNdot(ByRef U() As Single, ByRef V() As Single) As Single

        Dim I As Single
        Dim W(2) As Single

        For I = 0 To 2
            W(I) = U(I) * V(I)
        Next I
        FNdot = W(0) + W(1) + W(2)

    End Function

    ''' <summary>
    ''' Clamps slightly out-of-range inputs to ±π/2 rather than dividing by the square root of a
    ''' negative.
    ''' </summary>
    Function FNAsn(ByRef x As Single) As Single

        If (x * x > 1) Then
            ' Rounding past 1 is the end of the range.
            Return PI / 2 * Sign(x)
        Else
            Return Atan(x / Sqrt(-x * x + 1))
        End If

    End Function

    ''' <summary>
    ''' Att must be set before this runs. ILL is 100 × sin of the sun-attitude angle, and the return
    ''' value is the arcsine of the dot product.
    ''' </summary>
    Function FNsa() As Single

        SSA = FNdot(Att, Sun) 'Sun sat angle
        ILL = 100 * Sqrt(1 - SSA * SSA) 'Illuminated area of earth
        FNsa = FNAsn(SSA)

    End Function

    ''' <summary>
    ''' Rounds half up to Y decimals. FNsd(3.14159, 2) = Int(314.159 + 0.5) / 100 = 3.14.
    ''' </summary>
    Function FNsd(ByRef x As Single, ByRef Y As Single) As Single

        FNsd = Int(x * 10 ^ Y + 0.5) / 10 ^ Y

    End Function

    ''' <summary>
    ''' Int floors, so FNrn(-2.5) = Int(-2) = -2.
    ''' </summary>
    Function FNrn(ByRef x As Single) As Single

        FNrn = Int(x + 0.5)

    End Function

    ''' <summary>
    ''' Inputs are in radians, and the result is a unit vector.
    ''' </summary>
    Sub PROCptor(ByRef LAT As Single, ByRef LON As Single, ByRef U() As Single) 'Polar to rectangular conversion

        Dim CLAT As Single

        CLAT = Cos(LAT)
        U(0) = CLAT * Cos(LON)
        U(1) = CLAT * Sin(LON)
        U(2) = Sin(LAT)

    End Sub

    ''' <summary>
    ''' Advances the perigee and node by their precession rates over TS days. It then builds A =
    ''' Q·i·W for the current orbit orientation.
    ''' </summary>
    Sub PROCplane(ByRef DN As Single, ByRef TN As Single)

        Dim CW, SW, CQ As Single
        Dim X As Integer

        TS = DN - DE + (TN - TES) 'time since epoch
        WS = WPS + WD * TS 'argument of perigee
        QS = RAS + QD * TS 'right ascension of asc node
        CW = Cos(WS)
        SW = Sin(WS)
        CI = Cos(INCS)
        SI = Sin(INCS)
        CQ = Cos(QS)
        SQ = Sin(QS)
        ' Only normalises WS and QS into 0 to 2π. CW, SW, CQ and SQ are already taken.
        WS = FNatn(SW, CW)
        QS = FNatn(SQ, CQ)
        ' W is about Z (-w)
        ' i is about X (-i)
        ' Q is about Z (-q)
        For X = 0 To 2
            ' The inner counter is the module-level Y, so each call leaves Y at 3.
            For Y = 0 To 2
                W(X, Y) = 0
                i(X, Y) = 0
                Q(X, Y) = 0
            Next Y
        Next X
        W(2, 2) = 1
        W(0, 0) = CW
        W(0, 1) = -SW
        W(1, 0) = SW
        W(1, 1) = CW
        i(0, 0) = 1
        i(1, 1) = CI
        i(1, 2) = -SI
        i(2, 1) = SI
        i(2, 2) = CI
        Q(2, 2) = 1
        Q(0, 0) = CQ
        Q(0, 1) = -SQ
        Q(1, 0) = SQ
        Q(1, 1) = CQ
        'Euler to inertial matrix = qiw
        A(0, 0) = CW * CQ - SW * CI * SQ
        A(0, 1) = -SW * CQ - CW * CI * SQ
        A(0, 2) = SI * SQ
        A(1, 0) = CW * SQ + SW * CI * CQ
        A(1, 1) = -SW * SQ + CW * CI * CQ
        A(1, 2) = -SI * CQ
        A(2, 0) = SW * SI
        A(2, 1) = CW * SI
        A(2, 2) = CI

    End Sub

    ''' <summary>
    ''' Rotates an orbit-plane vector into inertial axes with A, so PROCplane must run first for the
    ''' same time.
    ''' </summary>
    Sub PROCptoc(ByRef U() As Single, ByRef V() As Single)

        V(0) = A(0, 0) * U(0) + A(0, 1) * U(1) + A(0, 2) * U(2)
        V(1) = A(1, 0) * U(0) + A(1, 1) * U(1) + A(1, 2) * U(2)
        V(2) = A(2, 0) * U(0) + A(2, 1) * U(1) + A(2, 2) * U(2)

    End Sub

    ''' <summary>
    ''' Fills both local and UTC date parts, and the time of day as fractions of a day. Only the
    ''' hour, minute and second are refreshed when the date strings are unchanged.
    ''' </summary>
    Sub ProcessTime() 'Daylight savings/Local time

        Dim dteLocal As DateTime
        Dim dteUtc As DateTime
        dteLocal = DateTime.Now
        dteUtc = DateTime.UtcNow
        StrDatel = FormatDateTime(dteLocal, DateFormat.ShortDate)
        StrDateu = FormatDateTime(dteUtc, DateFormat.ShortDate)
        StrTimel = FormatDateTime(dteLocal, DateFormat.LongTime)
        StrTimeu = FormatDateTime(dteUtc, DateFormat.LongTime)
        ' Both dates are kept, so a new local date that is still the same UTC date counts too.
        If OldDate <> StrDateu & StrDatel Then
            Yrl = DatePart(DateInterval.Year, dteLocal)
            Yr = DatePart(DateInterval.Year, dteUtc)
            Mtl = DatePart(DateInterval.Month, dteLocal)
            Mt = DatePart(DateInterval.Month, dteUtc)
            Dyl = DatePart(DateInterval.Day, dteLocal)
            Dyu = DatePart(DateInterval.Day, dteUtc)
            Dnl = FNday(Yrl, Mtl, Dyl)
            Dn = FNday(Yr, Mt, Dyu)
            OldDate = StrDateu & StrDatel
        End If
        Hrl = DatePart(DateInterval.Hour, dteLocal)
        Hru = DatePart(DateInterval.Hour, dteUtc)
        MinL = DatePart(DateInterval.Minute, dteLocal)
        MinU = DatePart(DateInterval.Minute, dteUtc)
        ' Local seconds serve both clocks, since they take the same second.
        Sec = DatePart(DateInterval.Second, dteLocal)
        MNL = MinL + Sec / 60
        MNU = MinU + Sec / 60
        ' For example, 18:30:00 gives (18 + 30/60) / 24 ≈ 0.7708.
        TNL = (Hrl + MNL / 60) / 24 'time now in decimal days since midnight now
        TN = (Hru + MNU / 60) / 24 'time now in decimal days since midnight UTC
        ' DateDiff counts the hour boundaries crossed, so a zone with a half-hour offset gives a
        ' value that depends on the minute.
        TimeOffset = DateDiff(DateInterval.Hour, DateTime.UtcNow, DateTime.Now)

    End Sub

    ''' <summary>
    ''' Inverts FNday and writes to the module-level Y and M. Day number 728308 becomes D = 728736,
    ''' Y = 1994, remainder 428, M = Int(428 / 30.61) = 13, day 428 - 397 = 31, then M = 12. Weekday
    ''' is (728736 + 5) Mod 7 = 6, which is "Sat".
    ''' </summary>
    Function FNShtdate(ByVal D As Integer) As String

        Dim Wd As Integer
        Dim Ms As Integer
        Dim Ds As Integer
        Dim tmp As String

        D = D + 428 'offset
        Wd = (D + 5) Mod 7 'weekday number
        Y = Int((D - 122.1) / YM) 'integer years
        D = CInt(D - Int(Y * YM)) 'remove years
        M = Int(D / 30.61) 'month
        D = CInt(D - Int(M * 30.6)) 'day
        ' Undoes the +1 that FNday's (Mx + 1) * 30.6 added. Months 13 and 14 then roll into the
        ' next year.
        M = M - 1
        If M > 12 Then
            M = M - 12
            Y = Y + 1
        End If
        tmp = FormatNumber(D, 0)
        If Len(tmp) = 1 Then tmp = "0" & tmp
        Ms = CInt(3 * M - 2)
        Ds = 3 * Wd + 1
        FNShtdate = tmp & " " & Mid("JanFebMarAprMayJunJulAugSepOctNovDec", Ms, 3) & " [" & _
            Mid("SunMonTueWedThuFriSat", Ds, 3) & "]"

    End Function

    ''' <summary>
    ''' Same arithmetic as FNShtdate, but D is ByRef, so the caller's variable is left holding the
    ''' day of the month.
    ''' </summary>
    Function FNdate(ByRef D As Integer) As String

        Dim Wd As Integer
        Dim Ms As Integer
        Dim Ds As Integer
        Dim tmp As String

        D = D + 428 'offset
        Wd = (D + 5) Mod 7 'weekday number
        Y = Int((D - 122.1) / YM) 'integer years
        D = CInt(D - Int(Y * YM)) 'remove years
        M = Int(D / 30.61) 'month
        D = CInt(D - Int(M * 30.6)) 'day
        M = M - 1
        If M > 12 Then
            M = M - 12
            Y = Y + 1
        End If
        tmp = FormatNumber(D, 0)
        If Len(tmp) = 1 Then tmp = "0" & tmp
        Ms = CInt(3 * M - 2)
        Ds = 3 * Wd + 1
        FNdate = Y & "   " & Mid("JanFebMarAprMayJunJulAugSepOctNovDec", Ms, 3) & "   " & tmp & _
           " [" & Mid("SunMonTueWedThuFriSat", Ds, 3) & "]"

    End Function

    ''' <summary>
    ''' All three arguments are ByRef and converted in place, so the caller's variables end up in
    ''' radians and km.
    ''' </summary>
    Sub PROCinit_obs(ByRef LA As Single, ByRef LO As Single, ByRef HT As Single) 'Observer's position

        Dim CLA As Single
        Dim SLA As Single
        Dim CLO As Single
        Dim SLO As Single
        Dim VB As Single
        Dim VV As Single
        Dim RGD As Single
        Dim RGDD As Single

        LA = RAD(LA)
        LO = RAD(LO)
        HT = HT / 1000.0 'elevation km
        CLA = Cos(LA)
        SLA = Sin(LA)
        CLO = Cos(LO)
        SLO = Sin(LO)
        RGD = 6356.7554
        RGDD = RGD * RGD
        ' Ellipsoid terms from the equatorial radius RE and the polar radius RGD. VB scales the
        ' equatorial components and VV the polar one.
        VV = Sqrt(RE * RE * CLA * CLA + RGDD * SLA * SLA)
        VB = RE * RE / VV + HT
        VV = RGDD / VV + HT
        ObsU(0, 0) = -SLA * CLO
        ObsU(0, 1) = -SLA * SLO
        ObsU(0, 2) = CLA
        ObsU(1, 0) = -SLO
        ObsU(1, 1) = CLO
        ObsU(1, 2) = 0.0
        ObsU(2, 0) = CLA * CLO
        ObsU(2, 1) = CLA * SLO
        ObsU(2, 2) = SLA
        Obs(0) = VB * ObsU(2, 0) 'Geo vector for observer
        Obs(1) = VB * ObsU(2, 1)
        Obs(2) = VV * ObsU(2, 2)
        ' The cross product of (0, 0, W0) with Obs. PROCrangevec subtracts it from the satellite
        ' velocity.
        Vobs(0) = -Obs(1) * W0
        Vobs(1) = Obs(0) * W0
        Vobs(2) = 0

    End Sub

    ''' <summary>
    ''' PROCsatvecpl must run before the rotations because it fills Satp and Vsatp. PROCplane then
    ''' sets A for the same time.
    ''' </summary>
    Sub PROCsatvec(ByRef DN As Single, ByRef TN As Single)

        Call PROCsatvecpl(DN, TN)
        Call PROCplane(DN, TN)
        Call PROCptoc(Satp, Sat)
        Call PROCptoc(Vsatp, Vsat)

    End Sub

    Sub PROCsatvecpl(ByRef DN As Single, ByRef TN As Single)

        '* Name : SATVEC
        '* Ref : AMSAT-NA JOURNAL APR 1985
        '* Purpose : Compute satellite position and velocity vectors.
        '* Parameters : DN is decimal days since epoch.
        '*            : TN is decimal days since midnight.
        '***************************************************************************

        Dim COSE As Single
        Dim SINE As Single
        Dim DRR As Single
        Dim DRU As Single
        Dim RES As Integer
        RES = 0

        TS = DN - DE + (TN - TES) 'time elapsed since epoch (days)
        ' Mean anomaly grows by the mean motion plus the M2 and M3 terms. DR removes whole
        ' revolutions, and RN adds them to the epoch orbit number.
        MAnow = MAS + (MMS + (M2 + M3 * TS) * TS) * TS
        DR = Int(MAnow / (2 * PI))
        MAnow = MAnow - (DR * 2 * PI)
        ' Mean anomaly scaled to 0-256 per revolution.
        MZ = (MAnow * 128) / PI
        RN = RVS + DR
        ' Newton iteration on Kepler's equation, stopping after a step below 1E-5 rad or after
        ' 1000 steps.
        EA = MAnow + ECS * (Sin(MAnow)) 'first guess at EA
        While 1
            COSE = Cos(EA)
            SINE = Sin(EA)
            DRR = 1 - ECS * COSE
            DRU = (EA - ECS * SINE - MAnow) / DRR
            EA = EA - DRU
            RES = RES + 1
            If RES = 1000 Then Exit While
            If Math.Abs(DRU) < 0.00001 Then Exit While
        End While

        ' Distance in km. DRR comes from the last iteration, so it lags the final EA by one small
        ' step.
        RSat = A0 * DRR
        Satp(0) = (COSE - ECS) / DRR
        Satp(1) = EC2 * SINE / DRR
        Satp(2) = 0
        ' N0 is in rad/s, so the velocity comes out in km/s.
        Vsatp(0) = -A0 * SINE / DRR * N0
        Vsatp(1) = B0 * COSE / DRR * N0
        Vsatp(2) = 0

    End Sub

    ''' <summary>
    ''' Needs PROCsatvec and PROCsunvec for the same time, and PROCinit_obs already run. The local
    ''' DLAT and DLON hide the module fields, so those fields are not changed.
    ''' </summary>
    Sub PROCrangevec(ByRef DN As Single, ByRef TN As Single) 'Compute orbital parameters

        Dim DLAT As Single
        Dim DLON As Single

        Call PROCr_az_el_sq(DN, TN) 'get satellite az el etc
        Call PROCctog(Vsat, Vsatg) 'sat vector(inertial to greenwich)
        Call PROCctog(Sun, Sung) 'sun vector(inertial to greenwich)
        Dim I As Integer
        For I = 0 To 2 'V in s- for relative velocity
            V(I) = Vsatg(I) - Vobs(I)
        Next I
        ' Range rate: the relative velocity projected on the unit observer-to-satellite vector R.
        RR = FNdot(V, R)
        ' Geocentric latitude and longitude of the point under the satellite.
        Call PROCrtop(Satg, SLAT, SLON)
        ' ObsU = Matrix to transform to the Obs local coordinate systems
        Sunl(0) = ObsU(0, 0) * Sung(0) + ObsU(0, 1) * Sung(1) + ObsU(0, 2) * Sung(2)
        Sunl(1) = ObsU(1, 0) * Sung(0) + ObsU(1, 1) * Sung(1) + ObsU(1, 2) * Sung(2)
        Sunl(2) = ObsU(2, 0) * Sung(0) + ObsU(2, 1) * Sung(1) + ObsU(2, 2) * Sung(2)
        Call PROCrtop(Sunl, DLAT, DLON)
        ' DLAT is the sun's elevation. Below -0.17 rad (about -9.7°) the status becomes "vis"
        ' unless PROCecl_test already set "ecl".
        If DLAT < -0.17 And ECLS <> "ecl" Then ECLS = "vis"

    End Sub

    Sub PROCr_az_el_sq(ByRef DN As Single, ByRef TN As Single) 'Range to satellite

        '- GHAE = GHA at epoch
        ' Sat = Vector from Earth Center to Satellite
        ' Obs = Vector from Earth Center to Observer
        ' Ant = Vector from Satellite along Antenna axis
        ' R = Vector from Observer to Satellite
        ' ObsU = Matrix to transform to the Obs local coordinate systems
        Call FNghaa(DN, TN) 'GHA at time DN,TN, into G
        Call PROCctog(Sat, Satg) 'sat vector (inertial to greenwich)
        Call PROCctog(Ant, Antg) 'antenna vector(inertial to greenwich)
        Dim I As Integer
        For I = 0 To 2
            S(I) = RSat * Satg(I)
            R(I) = S(I) - Obs(I)
        Next I
        ' RS is the range in km, taken before R is turned into a unit vector.
        RS = Sqrt(R(0) ^ 2 + R(1) ^ 2 + R(2) ^ 2) 'length for greenwich
        For I = 0 To 2 'Creates unit vector
            R(I) = R(I) / RS
        Next I
        Rl(0) = ObsU(0, 0) * R(0) + ObsU(0, 1) * R(1) + ObsU(0, 2) * R(2)
        Rl(1) = ObsU(1, 0) * R(0) + ObsU(1, 1) * R(1) + ObsU(1, 2) * R(2)
        Rl(2) = ObsU(2, 0) * R(0) + ObsU(2, 1) * R(1) + ObsU(2, 2) * R(2)
        ' Rl holds north, east and up parts, so PROCrtop returns elevation as LAT and azimuth from
        ' north toward east as LON.
        Call PROCrtop(Rl, EL, AZ)
        SQ = FNACS(-FNdot(R, Antg))

    End Sub

    ''' <summary>
    ''' Inertial to Greenwich rotation. FNghaa must have set G for the same time.
    ''' </summary>
    Sub PROCctog(ByRef U() As Single, ByRef V() As Single)

        V(0) = G(0, 0) * U(0) + G(0, 1) * U(1) + G(0, 2) * U(2)
        V(1) = G(1, 0) * U(0) + G(1, 1) * U(1) + G(1, 2) * U(2)
        V(2) = G(2, 0) * U(0) + G(2, 1) * U(1) + G(2, 2) * U(2)

    End Sub

    Sub PROCrtop(ByRef V() As Single, ByRef LAT As Single, ByRef LON As Single) 'Rectangular to Polar conversion

        Dim VL As Single
        Dim VLX As Single

        VL = Sqrt(V(0) ^ 2 + V(1) ^ 2 + V(2) ^ 2)
        ' A zero vector gives latitude and longitude of 0 instead of dividing by zero.
        If VL = 0 Then
            LAT = 0
            LON = 0
        Else
            LON = FNatn(V(1), V(0))
            VLX = V(2) / VL
            LAT = FNAsn(VLX)
        End If

    End Sub

    Sub PROCsunvec(ByRef DN As Single, ByRef TN As Single)

        '* Name : SUNVEC
        '* Purpose : Compute sun position vector from geocenter.
        '* Parameters : DN is decimal days since epoch.
        '*            : TN is decimal days since midnight.
        '***************************************************************************


        Dim EA As Single
        Dim LAMS As Single
        Dim SSN As Single

        TS = DN - DE + (TN - TES) 'time elapsed since epoch (days)
        EA = MASE + MASD * TS 'mean anomaly of sun
        ' Sun longitude with three correction terms in the sun's anomaly. Sun is then tilted from
        ' the ecliptic by CNS and SNS.
        LAMS = MRSE + WW * TS + EQC1 * Sin(EA) + EQC2 * Sin(2 * EA) + EQC3 * Sin(3 * EA)
        SSN = Sin(LAMS)
        Sun(0) = Cos(LAMS) 'unit vector inertial
        Sun(1) = SSN * CNS
        Sun(2) = SSN * SNS
        ' Declination goes into the LAT slot and right ascension into the LON slot.
        Call PROCrtop(Sun, Sdec, Sra)

    End Sub

    ''' <summary>
    ''' The transpose of A takes inertial directions into the orbit plane. U and V are the shared
    ''' module arrays, so their contents are overwritten. The plat and plon parameters hide the
    ''' module constants of the same name.
    ''' </summary>
    Sub PROCceltopl(ByRef dec As Single, ByRef RA As Single, ByRef plat As Single, ByRef plon As Single)

        Call PROCptor(dec, RA, U)
        V(0) = U(0) * A(0, 0) + U(1) * A(1, 0) + U(2) * A(2, 0)
        V(1) = U(0) * A(0, 1) + U(1) * A(1, 1) + U(2) * A(2, 1)
        V(2) = U(0) * A(0, 2) + U(1) * A(1, 2) + U(2) * A(2, 2)
        Call PROCrtop(V, plat, plon)

    End Sub

    Sub PROCctop(ByRef U() As Single, ByRef V() As Single)

        V(0) = U(0) * A(0, 0) + U(1) * A(1, 0) + U(2) * A(2, 0)
        V(1) = U(0) * A(0, 1) + U(1) * A(1, 1) + U(2) * A(2, 1)
        V(2) = U(0) * A(0, 2) + U(1) * A(1, 2) + U(2) * A(2, 2)

    End Sub

    ''' <summary>
    ''' Needs Sat and Sun for the same time. ANG is the cosine of the angle between the satellite
    ''' and the anti-sun direction.
    ''' </summary>
    Sub PROCecl_test() 'Satellite in eclipse

        Dim ANG As Single

        ANG = -FNdot(Sat, Sun)
        ' Clamps rounding excess so the Sqrt below stays real.
        If Math.Abs(ANG) > 1 Then ANG = Math.Sign(ANG)

        ' For example, RSat = 7000 km and ANG = 0.6 give 7000 × 0.8 / 6378.14 ≈ 0.878 earth radii.
        UMD = RSat * Sqrt(1 - ANG * ANG) / RE 'distance from the earth-sun line in earth radii
        If ANG >= 0 Then
            ECLS = " + "
        Else
            ECLS = " - "
        End If
        ' The satellite is in the shadow cylinder only when it is behind the earth (ANG ≥ 0) and
        ' within one earth radius of the line. The example above gives "ecl".
        If UMD <= 1 And ANG >= 0 Then ECLS = "ecl"

    End Sub

End Module
