' Wraps a native city record from poomlib.dll as a managed OutlookItem, exposing its coordinates,
' time-zone index, codes, name and country as properties. Each accessor makes one P/Invoke call
' against the ComPointer held by the base class and hands the returned status code to
' Core.CheckHResult before using any output. String getters receive a native string pointer,
' convert it to a .NET string and always pass the pointer to Core.SysFreeString. Setters validate
' in managed code before crossing into native code: inclusive ranges for the coordinates, and
' non-null with at most 256 characters for strings. Save refuses to run until Name and Country are
' both non-empty, and Copy wraps the pointer from the native copy call in a new City tied to the
' same application.
Option Explicit On
Imports System.Runtime.InteropServices
Imports TelvoNix.Poom.Internal
Namespace Poom
    Public NotInheritable Class City
        Inherits OutlookItem

        ''' <summary>
        ''' Every import here uses ExactSpelling, so the entry point is looked up by the exact name
        ''' shown, with no A or W suffix probing. Each returns an Int32 status rather than throwing.
        ''' SetLastError keeps the native last-error value readable through
        ''' Marshal.GetLastWin32Error.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_Longitude(ByVal self As IntPtr, ByRef pnLongitude As Int32) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_Longitude(ByVal self As IntPtr, ByVal nLongitude As Int32) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_Latitude(ByVal self As IntPtr, ByRef pnLatitude As Int32) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_Latitude(ByVal self As IntPtr, ByVal nLatitude As Int32) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_TimezoneIndex(ByVal self As IntPtr, ByRef pnIndex As Int32) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_TimezoneIndex(ByVal self As IntPtr, ByVal nIndex As Int32) As Int32
        End Function

        ''' <summary>
        ''' The string getters return the text through an IntPtr out parameter rather than a
        ''' marshaled String, so the caller owns the pointer and must free it.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_AirportCode(ByVal self As IntPtr, ByRef rbzAirportCode As IntPtr) As Int32
        End Function

        ''' <summary>
        ''' The LPWStr attribute overrides the Ansi CharSet for this parameter, so the native side
        ''' gets a null-terminated UTF-16 pointer valid only for the duration of the call.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_AirportCode(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal zAirportCode As String) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_CountryPhoneCode(ByVal self As IntPtr, ByRef rbzCountryPhoneCode As IntPtr) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_CountryPhoneCode(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal zCountryPhoneCode As String) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_AreaCode(ByVal self As IntPtr, ByRef rbzAreaCode As IntPtr) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_AreaCode(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal zAreaCode As String) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_Name(ByVal self As IntPtr, ByRef rbzName As IntPtr) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_Name(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal zName As String) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_Country(ByVal self As IntPtr, ByRef rbzCountry As IntPtr) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_put_Country(ByVal self As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal zCountry As String) As Int32
        End Function

        ''' <summary>
        ''' Only a getter is imported for InROM, which is why InRom below is read-only.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_get_InROM(ByVal self As IntPtr, ByRef rbInROM As Int32) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_Save(ByVal self As IntPtr) As Int32
        End Function

        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_Delete(ByVal self As IntPtr) As Int32
        End Function

        ''' <summary>
        ''' The copy comes back as a new native pointer in rpICity, which Copy wraps in a fresh City
        ''' object.
        ''' </summary>
        <DllImport("poomlib.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
        Private Shared Function ICity_Copy(ByVal self As IntPtr, ByRef rpICity As IntPtr) As Int32
        End Function

        Public Property Longitude() As Int32
            Get
                Dim nLongitude As Int32 = 0
                ' The status is checked before nLongitude is returned, so the caller never
                ' receives an unchecked value.
                Core.CheckHResult(ICity_get_Longitude(ComPointer, nLongitude))
                Return nLongitude
            End Get
            Set(ByVal Value As Int32)
                ' The range is inclusive: 18000 and -18000 are accepted, while 18001 throws before
                ' any native call is made.
                If Value < -18000 OrElse Value > 18000 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_PropertyOutOfRange", "Longitude", -18000, 18000))
                End If

                Core.CheckHResult(ICity_put_Longitude(ComPointer, Value))
            End Set
        End Property

        Public Property Latitude() As Int32
            Get
                Dim nLatitude As Int32 = 0
                Core.CheckHResult(ICity_get_Latitude(ComPointer, nLatitude))
                Return nLatitude
            End Get
            Set(ByVal Value As Int32)
                ' The same inclusive check as Longitude, with half the bound: -9000 passes and
                ' -9001 throws.
                If Value < -9000 OrElse Value > 9000 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_PropertyOutOfRange", "Latitude", -9000, 9000))
                End If

                Core.CheckHResult(ICity_put_Latitude(ComPointer, Value))
            End Set
        End Property

        Public Property TimeZoneIndex() As Int32
            Get
                Dim nIndex As Int32 = 0
                Core.CheckHResult(ICity_get_TimezoneIndex(ComPointer, nIndex))
                Return nIndex
            End Get
            Set(ByVal Value As Int32)
                ' Unlike Longitude and Latitude, no managed range check runs here, so any Int32
                ' goes straight to the native setter and only its status code is checked.
                Core.CheckHResult(ICity_put_TimezoneIndex(ComPointer, Value))
            End Set
        End Property

        Public Property AirportCode() As String
            Get
                Dim pAirportCode As IntPtr = IntPtr.Zero
                ' The status is captured outside Try, so the Finally block still runs if
                ' CheckHResult or the conversion throws inside it.
                Dim hr As Int32 = ICity_get_AirportCode(ComPointer, pAirportCode)
                Dim strAirportCode As String = String.Empty
                Try
                    Core.CheckHResult(hr)
                    ' PtrToStringUni reads UTF-16 characters up to the first null terminator.
                    strAirportCode = Marshal.PtrToStringUni(pAirportCode)
                Finally
                    ' In the Finally block, the pointer goes to Core.SysFreeString on both success
                    ' and failure paths, including when the status check throws.
                    Core.SysFreeString(pAirportCode)
                End Try
                Return strAirportCode
            End Get
            Set(ByVal Value As String)
                Argument.VerifyNotNull("value", Value)
                ' Length counts UTF-16 code units, so a 256-unit string is accepted and a 257-unit
                ' string throws before the native setter is reached.
                If Value.Length > 256 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "AirportCode", 256))
                End If
                Core.CheckHResult(ICity_put_AirportCode(ComPointer, Value))
            End Set
        End Property

        Public Property CountryPhoneCode() As String
            Get
                Dim pCountryPhoneCode As IntPtr = IntPtr.Zero
                Dim hr As Int32 = ICity_get_CountryPhoneCode(ComPointer, pCountryPhoneCode)
                Dim strCountryPhoneCode As String = String.Empty
                Try
                    Core.CheckHResult(hr)
                    strCountryPhoneCode = Marshal.PtrToStringUni(pCountryPhoneCode)
                Finally
                    Core.SysFreeString(pCountryPhoneCode)
                End Try
                Return strCountryPhoneCode
            End Get
            Set(ByVal Value As String)
                ' The same null check, then 256-character limit, as AirportCode. A null value
                ' fails VerifyNotNull before Length is read.
                Argument.VerifyNotNull("value", Value)
                If Value.Length > 256 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "CountryPhoneCode", 256))
                End If
                Core.CheckHResult(ICity_put_CountryPhoneCode(ComPointer, Value))
            End Set
        End Property

        Public Property AreaCode() As String
            Get
                Dim pAreaCode As IntPtr = IntPtr.Zero
                Dim hr As Int32 = ICity_get_AreaCode(ComPointer, pAreaCode)
                Dim strAreaCode As String = String.Empty
                Try
                    Core.CheckHResult(hr)
                    strAreaCode = Marshal.PtrToStringUni(pAreaCode)
                Finally
                    Core.SysFreeString(pAreaCode)
                End Try
                Return strAreaCode
            End Get
            Set(ByVal Value As String)
                ' Same validation order as the other string setters: null check first, then the
                ' 256-unit limit, then the native put.
                Argument.VerifyNotNull("value", Value)
                If Value.Length > 256 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "AreaCode", 256))
                End If
                Core.CheckHResult(ICity_put_AreaCode(ComPointer, Value))
            End Set
        End Property

        Public Property Name() As String
            Get
                Dim pName As IntPtr = IntPtr.Zero
                Dim hr As Int32 = ICity_get_Name(ComPointer, pName)
                Dim strName As String = String.Empty
                Try
                    Core.CheckHResult(hr)
                    strName = Marshal.PtrToStringUni(pName)
                Finally
                    Core.SysFreeString(pName)
                End Try
                Return strName
            End Get
            Set(ByVal Value As String)
                ' Name must pass this validation, but an empty string is still accepted here. Save
                ' is where an empty Name is rejected.
                Argument.VerifyNotNull("value", Value)
                If Value.Length > 256 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Name", 256))
                End If
                Core.CheckHResult(ICity_put_Name(ComPointer, Value))
            End Set
        End Property

        Public Property Country() As String
            Get
                Dim pCountry As IntPtr = IntPtr.Zero
                Dim hr As Int32 = ICity_get_Country(ComPointer, pCountry)
                Dim strCountry As String = String.Empty
                Try
                    Core.CheckHResult(hr)
                    strCountry = Marshal.PtrToStringUni(pCountry)
                Finally
                    Core.SysFreeString(pCountry)
                End Try
                Return strCountry
            End Get
            Set(ByVal Value As String)
                ' As with Name, an empty Country can be set, but Save will then refuse to run.
                Argument.VerifyNotNull("value", Value)
                If Value.Length > 256 Then
                    Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Country", 256))
                End If
                Core.CheckHResult(ICity_put_Country(ComPointer, Value))
            End Set
        End Property

        Public ReadOnly Property InRom() As Boolean
            Get
                Dim nInRom As Int32 = 0
                Core.CheckHResult(ICity_get_InROM(ComPointer, nInRom))
                ' The native call reports the flag as an Int32, and Core.VariantBoolToBoolean
                ' turns that into the Boolean returned.
                Return Core.VariantBoolToBoolean(nInRom)
            End Get
        End Property

        ''' <summary>
        ''' Friend, so only code in this assembly can create City wrappers. The pointer and
        ''' application are handed to the OutlookItem base, which exposes them as ComPointer and
        ''' Application.
        ''' </summary>
        Friend Sub New(ByVal application As OutlookApplication, ByRef pICity As IntPtr)
            MyBase.New(application, pICity)
        End Sub

        Public Overrides Sub Save()
            ' Each of these checks reads the property, which costs a native get call. Name is
            ' tested first, so with both fields empty the Name error is the one thrown.
            If Name.Length = 0 Then
                Throw New InvalidOperationException(Core.GetExceptionString("City_NameNotSet"))
            End If
            If Country.Length = 0 Then
                Throw New InvalidOperationException(Core.GetExceptionString("City_CountryNotSet"))
            End If

            ' The native save is reached only after both checks pass.
            Core.CheckHResult(ICity_Save(ComPointer))
        End Sub

        Public Overrides Sub Delete()
            ' No managed pre-checks run before the native delete. Its status code goes straight to
            ' CheckHResult.
            Core.CheckHResult(ICity_Delete(ComPointer))
        End Sub

        Public Overrides Function Copy() As OutlookItem
            Dim pICity As IntPtr = IntPtr.Zero
            ' If the copy call's status fails the check, no City is constructed. On success, the
            ' new pointer is wrapped with this object's Application.
            Core.CheckHResult(ICity_Copy(ComPointer, pICity))
            Return New City(Application, pICity)
        End Function

        Public Overrides Function ToString() As String
            ' Reading Name makes a native call, so ToString can throw whatever the Name getter
            ' throws.
            Return Me.Name
        End Function
    End Class
End Namespace
