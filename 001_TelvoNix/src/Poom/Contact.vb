' Wraps one native contact, reached through the ComPointer held by the OutlookItem base class, as
' a managed object with typed properties backed by flat exports from poomlib.dll. Every property
' read or write calls a native export, passes its HRESULT to Core.CheckHResult and keeps no
' managed copy, so each access is a fresh round trip to the native object. String getters receive
' a BSTR pointer, copy it into a managed String and free it in a Finally block, while string
' setters reject Nothing and over-long values before any native call. Dates cross as Double
' through Core conversion helpers, and BodyInk crosses as a blob held in separately allocated
' memory. Save, Delete, Copy and Display wrap the matching item-level exports, and Save and Delete
' run managed precondition checks first.
Imports System.Runtime.InteropServices
Imports TelvoNix.Poom.Internal
Imports TelvoNix.WindowsMobile
Imports TelvoNix.WindowsMobile.InteropServices

Namespace Poom
	''' <summary>
	''' Declares no fields of its own, so every value lives in the native object behind ComPointer.
	''' New instances come only from the Friend constructor, which Copy uses to wrap the pointer it
	''' gets back.
	''' </summary>
	Public NotInheritable Class Contact
		Inherits OutlookItem

#Region " Native Methods "

		''' <summary>
		''' Birthday and Anniversary are the only exports here that exchange a Double. Both the get
		''' and the put forms take it ByRef, so the getter's value comes back through the parameter.
		''' </summary>
		Private Declare Function IContact_get_Birthday Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pdBirthday As Double) As Integer
		Private Declare Function IContact_put_Birthday Lib "poomlib.dll" (ByVal self As IntPtr, ByRef dBirthday As Double) As Integer
		Private Declare Function IContact_get_Anniversary Lib "poomlib.dll" (ByVal self As IntPtr, ByRef pdAnniversary As Double) As Integer
		Private Declare Function IContact_put_Anniversary Lib "poomlib.dll" (ByVal self As IntPtr, ByRef dAnniversary As Double) As Integer
		''' <summary>
		''' Each string field has a get/put pair: the get export writes a BSTR pointer into rbz as
		''' an IntPtr, which the property getters free after copying, and the put export takes a
		''' managed String.
		''' </summary>
		Private Declare Function IContact_get_BusinessFaxNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		''' <summary>
		''' Only the put exports carry Unicode, so their String arguments are marshalled as UTF-16.
		''' The get exports need no character set because they return a raw pointer that
		''' PtrToStringUni later reads as UTF-16.
		''' </summary>
		Private Declare Unicode Function IContact_put_BusinessFaxNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessFaxNumber As String) As Integer
		Private Declare Function IContact_get_CompanyName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_CompanyName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zCompanyName As String) As Integer
		Private Declare Function IContact_get_Department Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Department Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zDepartment As String) As Integer
		Private Declare Function IContact_get_Email1Address Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Email1Address Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zEmail1Address As String) As Integer
		Private Declare Function IContact_get_MobileTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_MobileTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zMobileTelephoneNumber As String) As Integer
		Private Declare Function IContact_get_OfficeLocation Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_OfficeLocation Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zOfficeLocation As String) As Integer
		Private Declare Function IContact_get_PagerNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_PagerNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zPagerNumber As String) As Integer
		Private Declare Function IContact_get_BusinessTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_BusinessTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessTelephoneNumber As String) As Integer
		Private Declare Function IContact_get_JobTitle Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_JobTitle Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zJobTitle As String) As Integer
		Private Declare Function IContact_get_HomeTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeTelephoneNumber As String) As Integer
		Private Declare Function IContact_get_Email2Address Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Email2Address Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zEmail2Address As String) As Integer
		Private Declare Function IContact_get_Spouse Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Spouse Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zSpouse As String) As Integer
		Private Declare Function IContact_get_Email3Address Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Email3Address Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zEmail3Address As String) As Integer
		Private Declare Function IContact_get_Home2TelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Home2TelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHome2TelephoneNumber As String) As Integer
		Private Declare Function IContact_get_HomeFaxNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeFaxNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeFaxNumber As String) As Integer
		Private Declare Function IContact_get_CarTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_CarTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zCarTelephoneNumber As String) As Integer
		Private Declare Function IContact_get_AssistantName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_AssistantName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zAssistantName As String) As Integer
		Private Declare Function IContact_get_AssistantTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_AssistantTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zAssistantTelephoneNumber As String) As Integer
		Private Declare Function IContact_get_Children Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Children Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zChildren As String) As Integer
		Private Declare Function IContact_get_Categories Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Categories Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zCategories As String) As Integer
		Private Declare Function IContact_get_WebPage Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_WebPage Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zWebPage As String) As Integer
		Private Declare Function IContact_get_Business2TelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Business2TelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusiness2TelephoneNumber As String) As Integer
		''' <summary>
		''' The name fields from Title to Suffix follow the same get/put shape as every other string
		''' pair in this region.
		''' </summary>
		Private Declare Function IContact_get_Title Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Title Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zTitle As String) As Integer
		Private Declare Function IContact_get_FirstName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_FirstName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zFirstName As String) As Integer
		Private Declare Function IContact_get_MiddleName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_MiddleName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zMiddleName As String) As Integer
		Private Declare Function IContact_get_LastName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_LastName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zLastName As String) As Integer
		Private Declare Function IContact_get_Suffix Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Suffix Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zSuffix As String) As Integer
		''' <summary>
		''' The address fields come in three groups of five exports each (home, other and business),
		''' one pair per street, city, state, postal code and country.
		''' </summary>
		Private Declare Function IContact_get_HomeAddressStreet Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeAddressStreet Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeAddressStreet As String) As Integer
		Private Declare Function IContact_get_HomeAddressCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeAddressCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeAddressCity As String) As Integer
		Private Declare Function IContact_get_HomeAddressState Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeAddressState Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeAddressState As String) As Integer
		Private Declare Function IContact_get_HomeAddressPostalCode Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeAddressPostalCode Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeAddressPostalCode As String) As Integer
		Private Declare Function IContact_get_HomeAddressCountry Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_HomeAddressCountry Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zHomeAddressCountry As String) As Integer
		Private Declare Function IContact_get_OtherAddressStreet Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_OtherAddressStreet Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zOtherAddressStreet As String) As Integer
		Private Declare Function IContact_get_OtherAddressCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_OtherAddressCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zOtherAddressCity As String) As Integer
		Private Declare Function IContact_get_OtherAddressState Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_OtherAddressState Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zOtherAddressState As String) As Integer
		Private Declare Function IContact_get_OtherAddressPostalCode Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_OtherAddressPostalCode Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zOtherAddressPostalCode As String) As Integer
		Private Declare Function IContact_get_OtherAddressCountry Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_OtherAddressCountry Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zOtherAddressCountry As String) As Integer
		Private Declare Function IContact_get_BusinessAddressStreet Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_BusinessAddressStreet Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessAddressStreet As String) As Integer
		Private Declare Function IContact_get_BusinessAddressCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_BusinessAddressCity Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessAddressCity As String) As Integer
		Private Declare Function IContact_get_BusinessAddressState Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_BusinessAddressState Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessAddressState As String) As Integer
		Private Declare Function IContact_get_BusinessAddressPostalCode Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_BusinessAddressPostalCode Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessAddressPostalCode As String) As Integer
		Private Declare Function IContact_get_BusinessAddressCountry Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_BusinessAddressCountry Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBusinessAddressCountry As String) As Integer
		Private Declare Function IContact_get_RadioTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_RadioTelephoneNumber Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zRadioTelephoneNumber As String) As Integer
		Private Declare Function IContact_get_FileAs Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_FileAs Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zFileAs As String) As Integer
		Private Declare Function IContact_get_Body Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_Body Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zBody As String) As Integer
		''' <summary>
		''' The three Yomi exports are plain string pairs and are wrapped exactly like the name
		''' fields.
		''' </summary>
		Private Declare Function IContact_get_YomiCompanyName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_YomiCompanyName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zYomiCompanyName As String) As Integer
		Private Declare Function IContact_get_YomiFirstName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_YomiFirstName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zYomiFirstName As String) As Integer
		Private Declare Function IContact_get_YomiLastName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rbz As IntPtr) As Integer
		Private Declare Unicode Function IContact_put_YomiLastName Lib "poomlib.dll" (ByVal self As IntPtr, ByRef zYomiLastName As String) As Integer
		''' <summary>
		''' BodyInk passes a caller-supplied memory block ByVal as a pointer, unlike the string
		''' getters, which receive a pointer ByRef. The getter's block comes from Core.AllocBlobPtr
		''' and the setter's from Core.ByteArrayToBlobBlock.
		''' </summary>
		Private Declare Function IContact_get_BodyInk Lib "poomlib.dll" (ByVal self As IntPtr, ByVal pBodyInk As IntPtr) As Integer
		Private Declare Function IContact_put_BodyInk Lib "poomlib.dll" (ByVal self As IntPtr, ByVal pBodyInk As IntPtr) As Integer
		''' <summary>
		''' Save, Delete and Display take only the object pointer and report through their Integer
		''' HRESULT. The class methods with these names add managed checks or exception mapping
		''' around them.
		''' </summary>
		Private Declare Function IContact_Save Lib "poomlib.dll" (ByVal self As IntPtr) As Integer
		Private Declare Function IContact_Delete Lib "poomlib.dll" (ByVal self As IntPtr) As Integer
		''' <summary>
		''' Copy writes a pointer to a new native contact into rpIContact, and the Copy method hands
		''' that pointer to a new Contact wrapper.
		''' </summary>
		Private Declare Function IContact_Copy Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rpIContact As IntPtr) As Integer
		Private Declare Function IContact_Display Lib "poomlib.dll" (ByVal self As IntPtr) As Integer
		''' <summary>
		''' The object id is written into rnOid. Delete refuses to proceed when this value is 0.
		''' </summary>
		Private Declare Function IContact_get_Oid Lib "poomlib.dll" (ByVal self As IntPtr, ByRef rnOid As Integer) As Integer

#End Region
	
#Region " Properties "
	
		''' <summary>
		''' ToString returns FileAs, and FileAs is one of the four fields Save accepts as proof that
		''' the contact has a name. A non-empty FileAs alone is therefore enough to let Save
		''' proceed.
		''' </summary>
		Public Property FileAs() As String
			Get
				Dim bstrValue As String = String.Empty
				' Starts at zero, so the Finally block is handed a zero pointer rather than stale
				' data if the native call fails before writing it.
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					' The HRESULT is checked before the pointer is read, so a failure is reported
					' before any conversion is attempted.
					Core.CheckHResult(IContact_get_FileAs(ComPointer, pBSTRValue))
					' PtrToStringUni copies the characters up to the first null into a new managed
					' string. For a zero pointer it returns Nothing, so the String.Empty set above
					' is replaced either way.
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					' Freeing in Finally releases the native BSTR on every path, including when
					' the check or the copy throws. The managed string made above does not refer
					' to native memory, so the free does not affect it.
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				' Nothing is rejected before the length test, which would otherwise dereference
				' value.
				Argument.VerifyNotNull("value", value)
				' The limit counts UTF-16 code units: a 1023-character value is passed on, while a
				' 1024-character value throws here and the native field keeps its old content. An
				' empty string passes both tests.
				If value.Length > 1023 Then
					' The resource key, the field name and the limit go to Core.GetExceptionString
					' to build the message. Every string setter except Body uses this key and the
					' limit 1023.
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "FileAs", 1023))
				End If
				' The checked string goes straight to the native put export. The class keeps no
				' copy, so the next read fetches the value back from the native object.
				Core.CheckHResult(IContact_put_FileAs(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Title is a separate native field from JobTitle further down. Both use the 1023-character
		''' limit and the same fetch, copy and free sequence as FileAs.
		''' </summary>
		Public Property Title() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Title(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					' The literal Title in the message ties the exception to this field, so
					' renaming the property means changing this text as well.
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Title", 1023))
				End If
				Core.CheckHResult(IContact_put_Title(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' FirstName is one of the four fields Save checks. Setting it to a non-empty string is
		''' enough for Save to proceed, even when LastName, CompanyName and FileAs are empty.
		''' </summary>
		Public Property FirstName() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					' A failure here leaves the getter as an exception. It also aborts Save, which
					' reads FirstName whenever LastName is empty.
					Core.CheckHResult(IContact_get_FirstName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "FirstName", 1023))
				End If
				Core.CheckHResult(IContact_put_FirstName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' MiddleName is not among the fields Save checks, so a contact whose only name is a middle
		''' name is refused by Save.
		''' </summary>
		Public Property MiddleName() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_MiddleName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "MiddleName", 1023))
				End If
				Core.CheckHResult(IContact_put_MiddleName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' LastName is the first field Save reads. Because that check uses AndAlso, a non-empty
		''' LastName ends it after a single native call.
		''' </summary>
		Public Property LastName() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_LastName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "LastName", 1023))
				End If
				Core.CheckHResult(IContact_put_LastName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Suffix, like every string setter apart from Body, accepts the empty string, since it
		''' passes both the null test and the length test.
		''' </summary>
		Public Property Suffix() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Suffix(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Suffix", 1023))
				End If
				Core.CheckHResult(IContact_put_Suffix(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' JobTitle is not consulted by Save, so a contact that holds only a job title cannot be
		''' saved.
		''' </summary>
		Public Property JobTitle() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_JobTitle(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "JobTitle", 1023))
				End If
				Core.CheckHResult(IContact_put_JobTitle(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Department is limited in managed code, so a 2000-character value throws here and the
		''' native object never receives it.
		''' </summary>
		Public Property Department() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Department(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Department", 1023))
				End If
				Core.CheckHResult(IContact_put_Department(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' CompanyName is the third field Save reads, so a contact with a company name and no
		''' personal name still passes the Save check.
		''' </summary>
		Public Property CompanyName() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_CompanyName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "CompanyName", 1023))
				End If
				Core.CheckHResult(IContact_put_CompanyName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Phone numbers are free text: the setter checks only null and length, so no digit or
		''' format validation happens in managed code.
		''' </summary>
		Public Property BusinessTelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessTelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessTelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessTelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The fax number follows the same free-text rule as the other numbers, and any text of up
		''' to 1023 characters, letters included, is passed on.
		''' </summary>
		Public Property BusinessFaxNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessFaxNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessFaxNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessFaxNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The business address is spread over five properties (street, city, state, postal code
		''' and country). Each is set on its own, so updating one leaves the other four as they are
		''' in the native object.
		''' </summary>
		Public Property BusinessAddressCity() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessAddressCity(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessAddressCity", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessAddressCity(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The state is plain text under the same limit, and it is not checked against any list of
		''' values.
		''' </summary>
		Public Property BusinessAddressState() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessAddressState(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessAddressState", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessAddressState(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The postal code is kept as a String rather than a number, so a value such as "01234" is
		''' passed on with its leading zero.
		''' </summary>
		Public Property BusinessAddressPostalCode() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessAddressPostalCode(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessAddressPostalCode", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessAddressPostalCode(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The country closes the business address group and uses the same 1023-character rule as
		''' its other four parts.
		''' </summary>
		Public Property BusinessAddressCountry() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessAddressCountry(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessAddressCountry", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessAddressCountry(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Email addresses are not parsed in managed code; only null and length are checked before
		''' the text is passed on. Email2Address and Email3Address below work the same way.
		''' </summary>
		Public Property Email1Address() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Email1Address(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Email1Address", 1023))
				End If
				Core.CheckHResult(IContact_put_Email1Address(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The mobile number uses the generic string pattern, and an over-long value raises
		''' ArgumentOutOfRangeException naming MobileTelephoneNumber.
		''' </summary>
		Public Property MobileTelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_MobileTelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "MobileTelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_MobileTelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The web page is stored as text with no URI parsing, so a relative or malformed address
		''' reaches the native object unchanged.
		''' </summary>
		Public Property WebPage() As String
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_WebPage(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "WebPage", 1023))
				End If
				Core.CheckHResult(IContact_put_WebPage(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' OfficeLocation is a plain string field with the standard null and 1023-character checks.
		''' </summary>
		Public Property OfficeLocation() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_OfficeLocation(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "OfficeLocation", 1023))
				End If
				Core.CheckHResult(IContact_put_OfficeLocation(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' HomeTelephoneNumber and Home2TelephoneNumber further down are separate native fields,
		''' and each is read and written through its own export pair.
		''' </summary>
		Public Property HomeTelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeTelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeTelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeTelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The home address mirrors the business address group. Each of its five parts is fetched
		''' with its own native call, so reading a whole address takes five round trips.
		''' </summary>
		Public Property HomeAddressStreet() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeAddressStreet(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeAddressStreet", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeAddressStreet(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The city is read and written independently of the street, state, postal code and country
		''' of the same address.
		''' </summary>
		Public Property HomeAddressCity() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeAddressCity(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeAddressCity", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeAddressCity(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The state, like the other address parts, gets no validation beyond null and the
		''' 1023-character limit.
		''' </summary>
		Public Property HomeAddressState() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeAddressState(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeAddressState", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeAddressState(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The home postal code is held as text, just like the business one, so non-numeric codes
		''' are passed on as well.
		''' </summary>
		Public Property HomeAddressPostalCode() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeAddressPostalCode(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeAddressPostalCode", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeAddressPostalCode(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The country is the last of the five home address parts.
		''' </summary>
		Public Property HomeAddressCountry() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeAddressCountry(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeAddressCountry", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeAddressCountry(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Categories is a single String: the text is passed on and returned as one value, and
		''' nothing here splits it into separate categories.
		''' </summary>
		Public Property Categories() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Categories(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Categories", 1023))
				End If
				Core.CheckHResult(IContact_put_Categories(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The other address is the third address group and has the same five parts and limits as
		''' the home and business groups.
		''' </summary>
		Public Property OtherAddressStreet() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_OtherAddressStreet(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "OtherAddressStreet", 1023))
				End If
				Core.CheckHResult(IContact_put_OtherAddressStreet(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The city of the other address is set independently of the home and business city fields.
		''' </summary>
		Public Property OtherAddressCity() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_OtherAddressCity(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "OtherAddressCity", 1023))
				End If
				Core.CheckHResult(IContact_put_OtherAddressCity(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The state of the other address uses the standard string checks.
		''' </summary>
		Public Property OtherAddressState() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_OtherAddressState(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "OtherAddressState", 1023))
				End If
				Core.CheckHResult(IContact_put_OtherAddressState(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The postal code of the other address is kept as text, so leading zeros and letters are
		''' passed on.
		''' </summary>
		Public Property OtherAddressPostalCode() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_OtherAddressPostalCode(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "OtherAddressPostalCode", 1023))
				End If
				Core.CheckHResult(IContact_put_OtherAddressPostalCode(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The country closes the other address group.
		''' </summary>
		Public Property OtherAddressCountry() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_OtherAddressCountry(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "OtherAddressCountry", 1023))
				End If
				Core.CheckHResult(IContact_put_OtherAddressCountry(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The business street is declared after the rest of its group but belongs with
		''' BusinessAddressCity, BusinessAddressState, BusinessAddressPostalCode and
		''' BusinessAddressCountry.
		''' </summary>
		Public Property BusinessAddressStreet() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_BusinessAddressStreet(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "BusinessAddressStreet", 1023))
				End If
				Core.CheckHResult(IContact_put_BusinessAddressStreet(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The pager number is free text checked only for null and length.
		''' </summary>
		Public Property PagerNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_PagerNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "PagerNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_PagerNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The car telephone number uses the same pattern as the other number fields.
		''' </summary>
		Public Property CarTelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_CarTelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "CarTelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_CarTelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The home fax number is a separate native field from BusinessFaxNumber, with its own
		''' export pair.
		''' </summary>
		Public Property HomeFaxNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_HomeFaxNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "HomeFaxNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_HomeFaxNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Business2TelephoneNumber is independent of BusinessTelephoneNumber, so setting one never
		''' changes the other in managed code.
		''' </summary>
		Public Property Business2TelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Business2TelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Business2TelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_Business2TelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Home2TelephoneNumber is independent of HomeTelephoneNumber in the same way.
		''' </summary>
		Public Property Home2TelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Home2TelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Home2TelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_Home2TelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The radio telephone number follows the standard string pattern.
		''' </summary>
		Public Property RadioTelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_RadioTelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "RadioTelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_RadioTelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The second email address has the same checks as Email1Address, with no format test.
		''' </summary>
		Public Property Email2Address() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Email2Address(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Email2Address", 1023))
				End If
				Core.CheckHResult(IContact_put_Email2Address(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The third email address completes the set of three independent email fields.
		''' </summary>
		Public Property Email3Address() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Email3Address(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Email3Address", 1023))
				End If
				Core.CheckHResult(IContact_put_Email3Address(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The assistant's name is plain text under the standard limit.
		''' </summary>
		Public Property AssistantName() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_AssistantName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "AssistantName", 1023))
				End If
				Core.CheckHResult(IContact_put_AssistantName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' The assistant's telephone number is free text like the other numbers.
		''' </summary>
		Public Property AssistantTelephoneNumber() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_AssistantTelephoneNumber(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "AssistantTelephoneNumber", 1023))
				End If
				Core.CheckHResult(IContact_put_AssistantTelephoneNumber(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Birthday's setter has no null or range check of its own. Any DateTime goes to
		''' Core.DateTimeToOleDate, and any failure comes from that conversion or from CheckHResult.
		''' </summary>
		Public Property Birthday() As DateTime
			Get
				' Initialised to 0 so that the ByRef argument holds a defined value before the
				' native getter writes into it.
				Dim oleBirthday As Double = 0
				Core.CheckHResult(IContact_get_Birthday(ComPointer, oleBirthday))
				' The Double returned by the native side is turned into a DateTime by
				' Core.OleDateToDateTime, and nothing is cached.
				Return Core.OleDateToDateTime(oleBirthday)
			End Get
			Set(ByVal value As Date)
				' The converted Double is a function result, so VB passes a temporary to the ByRef
				' parameter and discards any write-back from the native side.
				Core.CheckHResult(IContact_put_Birthday(ComPointer, Core.DateTimeToOleDate(value)))
			End Set
		End Property
	
		''' <summary>
		''' Anniversary works exactly like Birthday: a Double crosses the boundary and Core converts
		''' it in both directions.
		''' </summary>
		Public Property Anniversary() As DateTime	
			Get
				Dim oleAnniversary As Double = 0
				Core.CheckHResult(IContact_get_Anniversary(ComPointer, oleAnniversary))
				Return Core.OleDateToDateTime(oleAnniversary)
			End Get
			Set(ByVal value As Date)
				' As with Birthday, the converted value is passed to the ByRef parameter through a
				' temporary.
				Core.CheckHResult(IContact_put_Anniversary(ComPointer, Core.DateTimeToOleDate(value)))
			End Set
		End Property
	
		''' <summary>
		''' The spouse's name is plain text under the standard 1023-character rule.
		''' </summary>
		Public Property Spouse() As String
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Spouse(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Spouse", 1023))
				End If
				Core.CheckHResult(IContact_put_Spouse(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Children is one String rather than a list, so the 1023-character limit applies to the
		''' whole text.
		''' </summary>
		Public Property Children() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Children(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "Children", 1023))
				End If
				Core.CheckHResult(IContact_put_Children(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' YomiCompanyName is a separate field from CompanyName, and Save does not consult it.
		''' </summary>
		Public Property YomiCompanyName() As String	
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_YomiCompanyName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "YomiCompanyName", 1023))
				End If
				Core.CheckHResult(IContact_put_YomiCompanyName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' YomiFirstName is not read by Save, so only FirstName counts toward the name check.
		''' </summary>
		Public Property YomiFirstName() As String
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_YomiFirstName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "YomiFirstName", 1023))
				End If
				Core.CheckHResult(IContact_put_YomiFirstName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' YomiLastName is likewise ignored by Save, which looks only at LastName.
		''' </summary>
		Public Property YomiLastName() As String
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_YomiLastName(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				If value.Length > 1023 Then
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_StringTooLong", "YomiLastName", 1023))
				End If
				Core.CheckHResult(IContact_put_YomiLastName(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' Body is the one string field with a larger limit and its own error key.
		''' </summary>
		Public Property Body() As String
			Get
				Dim bstrValue As String = String.Empty
				Dim pBSTRValue As IntPtr = IntPtr.Zero
				Try
					Core.CheckHResult(IContact_get_Body(ComPointer, pBSTRValue))
					bstrValue = Marshal.PtrToStringUni(pBSTRValue)
				Finally
					Core.SysFreeString(pBSTRValue)
				End Try
				Return bstrValue
			End Get
			Set(ByVal value As String)
				Argument.VerifyNotNull("value", value)
				' The limit is 61440 characters instead of 1023. The message is given 60, and 60 ×
				' 1024 = 61440, so a 61440-character body is accepted and 61441 characters are
				' rejected.
				If value.Length > 61440 Then
					' This is the only setter that uses the Common_DataOutOfRange key rather than
					' Common_StringTooLong.
					Throw New ArgumentOutOfRangeException(Core.GetExceptionString("Common_DataOutOfRange", "Body", 60))
				End If
				Core.CheckHResult(IContact_put_Body(ComPointer, value))
			End Set
		End Property
	
		''' <summary>
		''' BodyInk is the only property that exchanges raw bytes, and it moves them through a blob
		''' structure in native memory.
		''' </summary>
		Public Property BodyInk() As Byte()
			Get
				' Filled only after the native call succeeds, and disposed in the Finally below.
				Dim blob As CEBlob
				' The block is allocated before the Try, so the Finally frees it whether or not
				' the native call and the conversion succeed.
				Dim pBlobContent As IntPtr = Core.AllocBlobPtr()
				Try
					' The native getter fills the block at pBlobContent rather than returning a
					' new pointer.
					Core.CheckHResult(IContact_get_BodyInk(ComPointer, pBlobContent))
					' Core.BlobPtrToBlob reads the filled block into a CEBlob, which GetData then
					' turns into the returned array.
					blob = Core.BlobPtrToBlob(pBlobContent)
					' GetData runs before the Finally, so the data is read while the blob and its
					' memory block are still alive.
					Return blob.GetData()
				Finally
					' The blob is disposed before the memory block it was read from is freed.
					blob.Dispose()
					' Freed last, after the blob that refers to it has been disposed.
					MemoryBlock.Free(pBlobContent)
				End Try
			End Get
			Set(ByVal value As Byte())
				' Nothing is rejected, but an empty array passes and is marshalled like any other.
				Argument.VerifyNotNull("value", value)
				
				' Marshal the byte array into a block of memory
				Dim memblock As MemoryBlock = Core.ByteArrayToBlobBlock(value)
				
				' Set the property
				' The memory block has to stay valid for the whole native call, so it is freed
				' only after put_BodyInk has returned.
				Try
					Core.CheckHResult(IContact_put_BodyInk(ComPointer, memblock.BaseAddress))
				Finally
					' Runs even if CheckHResult throws, so a failed set still releases the block.
					memblock.Free()
				End Try
			End Set
		End Property	
		
		''' <summary>
		''' Read-only, and fetched from the native object on each access. Delete relies on a value
		''' of 0.
		''' </summary>
		Public ReadOnly Property Oid() As Integer
			Get
				Dim id As Integer = 0
				Core.CheckHResult(IContact_get_Oid(ComPointer, id))
				Return id
			End Get
		End Property
		
#End Region
		
		''' <summary>
		''' Friend, so wrappers are created only inside this assembly, for example by Copy. The
		''' pointer and the application are handed to OutlookItem, which supplies the ComPointer and
		''' Application members used throughout this class.
		''' </summary>
		Friend Sub New(ByVal application As OutlookApplication, ByRef pIContact As IntPtr)
			MyBase.New(application, pIContact)
		End Sub
		
		''' <summary>
		''' Runs a managed name check before the native save, so a contact without any name is
		''' refused without calling IContact_Save.
		''' </summary>
		Public Overrides Sub Save()		
			' IContact requires a LastName, FirstName, CompanyName or FileAs
			With Me
				' Each test reads a property from the native object, and AndAlso stops at the
				' first non-empty field. For example, with LastName empty and FirstName holding a
				' value, two calls are made and Save goes ahead; if all four are empty, four calls
				' are made and the exception is thrown.
				If .LastName.Length = 0 AndAlso .FirstName.Length = 0 AndAlso .CompanyName.Length = 0 AndAlso .FileAs.Length = 0 Then
					Throw New InvalidOperationException(Core.GetExceptionString("Contact_InsufficientData"))
				End If
			End With
		
			' Reached only when at least one of the four name fields is non-empty.
			Core.CheckHResult(IContact_Save(ComPointer))
		End Sub
		
		''' <summary>
		''' A new member of Contact rather than an override, so it is available only through a
		''' Contact reference.
		''' </summary>
		Public Sub Display()
			Try
				' An ArgumentException from the check is rethrown below as
				' InvalidOperationException; any other exception passes through unchanged.
				Core.CheckHResult(IContact_Display(ComPointer))
			Catch ex As ArgumentException
				' Keeps the original exception as InnerException, so the native HRESULT detail is
				' not lost.
				Throw New InvalidOperationException(Core.GetExceptionString("Common_CannotDisplayChangedItem"), ex)
			End Try
		End Sub
	
		''' <summary>
		''' Overrides the base Delete and refuses before any native delete call when the object id
		''' is 0.
		''' </summary>
		Public Overrides Sub Delete()
			' Reading Oid is itself a native call, so a failure there surfaces from Delete before
			' the delete export is reached.
			If Me.Oid = 0 Then
				Throw New InvalidOperationException(Core.GetExceptionString("Common_CannotDeleteZeroOid"))
			End If
			
			Core.CheckHResult(IContact_Delete(ComPointer))
		End Sub
		
		''' <summary>
		''' Returns the copy typed as OutlookItem, and callers cast it to Contact for the
		''' contact-specific members.
		''' </summary>
		Public Overrides Function Copy() As OutlookItem
			' Starts at zero, and no wrapper is built if CheckHResult throws, because the
			' constructor call comes only after the check.
			Dim pIContact As IntPtr = IntPtr.Zero
			Core.CheckHResult(IContact_Copy(ComPointer, pIContact))
			' The new wrapper shares this contact's Application and owns the pointer the native
			' Copy produced.
			Return New Contact(Application, pIContact)
		End Function
		
		''' <summary>
		''' Returns FileAs, so converting a contact to a string makes a native call and can throw
		''' whatever the FileAs getter throws.
		''' </summary>
		Public Overrides Function ToString() As String
			Return Me.FileAs
		End Function
	End Class
End Namespace
