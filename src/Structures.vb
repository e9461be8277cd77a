''' <summary>
''' Groups plain data holders: agent records with parsed permissions, country data, SMTP settings,
''' upload file descriptors and an integer/name pair. The Agent constructors turn
''' semicolon-separated strings into Rights, Schemes and per-language translation rights, and
''' AgentType decides whether any of those strings is read at all. UploadFile derives its file name
''' and FileType from the given name and extension, creating a GUID when none is given. The classes
''' share no state, and each constructor fills only its own instance.
''' </summary>
Public Class Structures

	''' <summary>
	''' Which permission lists get filled depends on AgentType compared numerically with 1.
	''' </summary>
	Public Class Agent
		Public Property GUID As String
		Public Property AgentType As Enums.AgentType
		Public Property AgentLevel As Enums.AgentLevel
		Public Property Name As String
		Public Property Rights As ArrayList
		Public Property Schemes As ArrayList
		Public Property Email As String
		Public Property LastLogin As Date
		Public Property CustomerReferer As String
		Public Property CustomerNumber As Integer
		Public Property CustomerCompany As String
		Public Property CustomerLanguage As Enums.Language
		Public Property TranslationsRights As List(Of TranslationsRight)
		''' <summary>
		''' One entry per language code, or a key entry that has IsKey set and LanguageCode 0.
		''' </summary>
		Public Class TranslationsRight
			Public Property LanguageCode As Enums.Language
			Public Property IsKey As Boolean
			Public Property Read As Boolean
			Public Property Write As Boolean
			Public Property Delete As Boolean
		End Class
		''' <summary>
		''' Gives every property a non-Nothing value, so callers can read the lists and strings
		''' without null checks; LastLogin starts at 12/31/1899.
		''' </summary>
		Public Sub New()
			Me.TranslationsRights = New List(Of TranslationsRight)
			Me.GUID = ""
			Me.AgentType = Enums.AgentType.Agent
			Me.AgentLevel = Enums.AgentLevel.NotSet
			Me.Rights = New ArrayList
			Me.Schemes = New ArrayList
			Me.Name = ""
			Me.Email = ""
			Me.LastLogin = #12/31/1899#
			Me.CustomerReferer = ""
			Me.CustomerNumber = 0
			Me.CustomerCompany = ""
			Me.CustomerLanguage = Enums.Language.eng
			Me.Rights = New ArrayList
			Me.TranslationsRights = New List(Of TranslationsRight)
		End Sub
		''' <summary>
		''' Schemes and AgentLevel are not assigned here, so Schemes stays Nothing and AgentLevel
		''' keeps its enum default.
		''' </summary>
		Public Sub New(ByVal aGUID As String, ByVal aAgentType As Enums.AgentType, ByVal aRights As String, ByVal aTranslationsRights As String, ByVal aFirstname As String, ByVal aLastname As String, ByVal aEmail As String, ByVal aLastLogin As Date, ByVal aCustomerReferer As String, ByVal aCustomerNumber As Integer, ByVal aCustomerCompany As String, ByVal aCustomerLanguage As Enums.Language)
			Me.TranslationsRights = New List(Of TranslationsRight)
			Me.GUID = aGUID
			Me.AgentType = aAgentType
			Me.Rights = New ArrayList
			' Joins first and last name with one space, e.g. "Ann" and "Lee" give "Ann Lee"; an
			' empty first name leaves a leading space.
			Me.Name = String.Format("{0} {1}", aFirstname, aLastname)
			Me.Email = aEmail
			Me.LastLogin = aLastLogin
			Me.CustomerReferer = aCustomerReferer
			Me.CustomerNumber = aCustomerNumber
			Me.CustomerCompany = aCustomerCompany
			Me.CustomerLanguage = aCustomerLanguage
			Me.TranslationsRights = New List(Of TranslationsRight)
			' Types at 1 or below ignore aRights and aTranslationsRights and get a single key
			' right with full read, write and delete, while Rights stays empty.
			If Not aAgentType > 1 Then
				Me.TranslationsRights.Add(New TranslationsRight With {
										  .IsKey = True,
										  .LanguageCode = 0,
										  .Read = True,
										  .Write = True,
										  .Delete = True})
			Else
				' Rights holds the ";"-separated values of aRights as Integer elements.
				Me.Rights = Common.StringToArrayList(aRights, ";", GetType(Integer))
				' In VB a Nothing string compares equal to "", so Nothing and "" both skip parsing
				' and leave TranslationsRights empty.
				If aTranslationsRights > "" Then
					' Expected form is "code,read,write,delete;..." e.g.
					' "key,True,True,False;3,True,False,False" gives a key entry (read, write) and
					' a language 3 entry (read only).
					Dim _rights() As String = Split(aTranslationsRights, ";")
					For Each _right As String In _rights
						Dim _LanguageCode As String = ""
						Dim _Read As Boolean = False
						Dim _Write As Boolean = False
						Dim _Delete As Boolean = False
						Dim _values() As String = Split(_right, ",")
						Try
							' Missing trailing fields keep False; each present field is converted
							' from String to Boolean, and a failed conversion throws into the
							' Catch, which drops only that entry.
							If _values.Length > 0 Then _LanguageCode = _values(0)
							If _values.Length > 1 Then _Read = _values(1)
							If _values.Length > 2 Then _Write = _values(2)
							If _values.Length > 3 Then _Delete = _values(3)
							' "key" is matched case-insensitively; any other code goes through
							' CInt, so a non-numeric or empty code (e.g. from a trailing ";")
							' throws and that entry is skipped.
							If String.Equals(_LanguageCode, "key", StringComparison.CurrentCultureIgnoreCase) Then
								Me.TranslationsRights.Add(New TranslationsRight With {
															   .LanguageCode = 0,
															   .IsKey = True,
															   .Read = _Read,
															   .Write = _Write,
															   .Delete = _Delete})
							Else
								Me.TranslationsRights.Add(New TranslationsRight With {
															   .LanguageCode = CInt(_LanguageCode),
															   .Read = _Read,
															   .Write = _Write,
															   .Delete = _Delete})
							End If
						Catch ex As Exception
						End Try
					Next
				End If
			End If
		End Sub
		''' <summary>
		''' Fills Schemes but no customer fields or AgentLevel; TranslationsRights stays empty for
		''' every AgentType here, unlike the other parameterised constructors.
		''' </summary>
		Public Sub New(ByVal aGUID As String, ByVal aAgentType As Enums.AgentType, ByVal aRights As String, ByVal aSchemes As String, ByVal aFirstname As String, ByVal aLastname As String, ByVal aEmail As String, ByVal aLastLogin As Date)
			Me.TranslationsRights = New List(Of TranslationsRight)
			Me.GUID = aGUID
			Me.AgentType = aAgentType
			Me.Rights = New ArrayList
			Me.Schemes = New ArrayList
			Me.Name = String.Format("{0} {1}", aFirstname, aLastname)
			Me.Email = aEmail
			Me.LastLogin = aLastLogin
			' Only types above 1 get Rights (Integer elements) and Schemes (String elements);
			' otherwise both stay empty lists.
			If aAgentType > 1 Then
				Me.Rights = Common.StringToArrayList(aRights, ";", GetType(Integer))
				Me.Schemes = Common.StringToArrayList(aSchemes, ";", GetType(String))
			End If

		End Sub
		''' <summary>
		''' Same as the constructor without aAgentLevel, except AgentLevel is stored and Schemes
		''' starts as an empty list that is never filled from input.
		''' </summary>
		Public Sub New(ByVal aGUID As String, ByVal aAgentType As Enums.AgentType, ByVal aAgentLevel As Enums.AgentLevel, ByVal aRights As String, ByVal aTranslationsRights As String, ByVal aFirstname As String, ByVal aLastname As String, ByVal aEmail As String, ByVal aLastLogin As Date, ByVal aCustomerReferer As String, ByVal aCustomerNumber As Integer, ByVal aCustomerCompany As String, ByVal aCustomerLanguage As Enums.Language)
			Me.TranslationsRights = New List(Of TranslationsRight)
			Me.GUID = aGUID
			Me.AgentType = aAgentType
			Me.AgentLevel = aAgentLevel
			Me.Rights = New ArrayList
			Me.Schemes = New ArrayList
			Me.Name = String.Format("{0} {1}", aFirstname, aLastname)
			Me.Email = aEmail
			Me.LastLogin = aLastLogin
			Me.CustomerReferer = aCustomerReferer
			Me.CustomerNumber = aCustomerNumber
			Me.CustomerCompany = aCustomerCompany
			Me.CustomerLanguage = aCustomerLanguage
			Me.TranslationsRights = New List(Of TranslationsRight)
			' Same rule as above: types at 1 or below get one full key right and no parsed Rights.
			If Not aAgentType > 1 Then
				Me.TranslationsRights.Add(New TranslationsRight With {
										  .IsKey = True,
										  .LanguageCode = 0,
										  .Read = True,
										  .Write = True,
										  .Delete = True})
			Else
				Me.Rights = Common.StringToArrayList(aRights, ";", GetType(Integer))
				' Parsing below matches the other constructor: bad entries are skipped silently,
				' and missing flags default to False.
				If aTranslationsRights > "" Then
					Dim _rights() As String = Split(aTranslationsRights, ";")
					For Each _right As String In _rights
						Dim _LanguageCode As String = ""
						Dim _Read As Boolean = False
						Dim _Write As Boolean = False
						Dim _Delete As Boolean = False
						Dim _values() As String = Split(_right, ",")
						Try
							If _values.Length > 0 Then _LanguageCode = _values(0)
							If _values.Length > 1 Then _Read = _values(1)
							If _values.Length > 2 Then _Write = _values(2)
							If _values.Length > 3 Then _Delete = _values(3)
							If String.Equals(_LanguageCode, "key", StringComparison.CurrentCultureIgnoreCase) Then
								Me.TranslationsRights.Add(New TranslationsRight With {
														  .LanguageCode = 0,
														  .IsKey = True,
														  .Read = _Read,
														  .Write = _Write,
														  .Delete = _Delete})
							Else
								Me.TranslationsRights.Add(New TranslationsRight With {
														  .LanguageCode = CInt(_LanguageCode),
														  .Read = _Read,
														  .Write = _Write,
														  .Delete = _Delete})
							End If
						Catch ex As Exception
						End Try
					Next
				End If
			End If

		End Sub

	End Class

	Public Class Country
		Public Property GUID As String
		Public Property IsActive As Boolean
		Public Property Name As String
		Public Property ISO2 As String
		Public Property ISO3 As String
		Public Property NumCode As Integer
		Public Property Zone As Integer
		Public Property TaxZone As Integer
		Public Property EnableP2PEncryption As Boolean
	End Class

	''' <summary>
	''' Mail server settings; the field initialisers give an empty instance port 25 and SSL off.
	''' </summary>
	Public Class SMTP
		Public Host As String = ""
		Public Port As Integer = 25
		Public EnableSSL As Boolean = False
		Public Username As String = ""
		Public Password As String = ""
		Public EMail As String = ""
		Public Name As String = ""

		Public Sub New()
		End Sub
		Public Sub New(ByVal inHost As String, ByVal inPort As Integer, ByVal inEnableSSL As Boolean, ByVal inUsername As String, ByVal inPassword As String, ByVal inEmail As String, ByVal inName As String)
			Me.Host = inHost
			' An Integer compared with Nothing is compared with 0, so port 0 becomes 25; IIf
			' evaluates both branches and returns Object, which is converted back to Integer.
			Me.Port = IIf(inPort = Nothing, 25, inPort)
			Me.EnableSSL = inEnableSSL
			Me.Username = inUsername
			Me.Password = inPassword
			Me.EMail = inEmail
			Me.Name = inName
		End Sub
	End Class

	Public Class EnabledDomain___OBSOLETE
		Public HTTP_HOST As String = ""
		Public Sub New()
		End Sub
		Public Sub New(ByVal inHTTP_HOST As String)
			Me.HTTP_HOST = inHTTP_HOST
		End Sub
	End Class

	Public Class UploadFile
		''' <summary>
		''' Matching uses only the member names against the extension, so "jpg" and "jpeg", and
		''' "tif" and "tiff", map to distinct values.
		''' </summary>
		Public Enum FileTypes
			NotSet = 0
			png = 11
			jpg = 12
			jpeg = 13
			gif = 14
			bmp = 15
			tif = 16
			tiff = 17
			pdf = 21

			rar = 51
			zip = 61
		End Enum

		Public GUID As String
		Public FileType As FileTypes					' set internally upon initalize with GUID, FileName and FileExtension
		Public FileName As String
		Public FileSize As Integer
		Public FileBytes As Byte()
		Public ImageThumb As Byte()

		''' <summary>
		''' Example: "C:\docs\scan.PDF" with an empty extension keeps "scan.PDF", takes ".PDF",
		''' compares "pdf" and sets FileTypes.pdf; an unknown extension leaves NotSet.
		''' </summary>
		Public Sub New(ByVal _guid As String, ByVal _fileName As String, ByVal _fileExtension As String)
			Me.GUID = _guid
			Me.FileType = FileTypes.NotSet
			Me.FileName = _fileName

			' Nothing also equals "" here, so a Nothing GUID is replaced too.
			If GUID = "" Then GUID = Common.NewGUID(32)
			' Only backslashes are treated as path separators; a name with forward slashes keeps
			' its path.
			If FileName > "" AndAlso FileName.IndexOf("\") > -1 Then FileName = FileName.Substring(FileName.LastIndexOf("\") + 1)
			If _fileExtension = "" Then
				If FileName > "" AndAlso FileName.Contains(".") Then _fileExtension = FileName.Substring(FileName.LastIndexOf("."))
			End If

			' Without Exit For the loop runs to the end, but member names are unique, so at most
			' one matches.
			For Each _FileType As FileTypes In [Enum].GetValues(GetType(FileTypes))
				If [Enum].GetName(GetType(FileTypes), _FileType).ToLower = LCase(Replace(_fileExtension, ".", "")) Then
					Me.FileType = _FileType
				End If
			Next
		End Sub

		''' <summary>
		''' FileSize is read from _fileBytes.Length, so _fileBytes must not be Nothing; the name and
		''' type rules match the three-argument constructor.
		''' </summary>
		Public Sub New(ByVal _guid As String, ByVal _fileName As String, ByVal fileExtension As String, ByVal _fileBytes As Byte(), ByVal _imageThumb As Byte())
			Me.GUID = _guid
			Me.FileType = FileTypes.NotSet
			Me.FileName = _fileName
			Me.FileSize = _fileBytes.Length
			Me.FileBytes = _fileBytes
			Me.ImageThumb = _imageThumb

			If GUID = "" Then GUID = Common.NewGUID(32)
			If FileName > "" AndAlso FileName.IndexOf("\") > -1 Then FileName = FileName.Substring(FileName.LastIndexOf("\") + 1)
			If fileExtension = "" Then
				If FileName > "" AndAlso FileName.Contains(".") Then fileExtension = FileName.Substring(FileName.LastIndexOf("."))
			End If

			For Each _FileType As FileTypes In [Enum].GetValues(GetType(FileTypes))
				If [Enum].GetName(GetType(FileTypes), _FileType).ToLower = LCase(Replace(fileExtension, ".", "")) Then
					Me.FileType = _FileType
					Exit For
				End If
			Next
		End Sub
	End Class

	''' <summary>
	''' Pairs an integer Value with a Name.
	''' </summary>
	Public Class Enumm
		Public Property Value As Integer
		Public Property Name As String
	End Class

End Class
