' Resolves and stores sixteen custom colour slots and exposes the product name. Each slot starts
' from its per-user My.Settings value. When that value is -1, the AppSettings entry with the same
' key is used instead, and white is used if that entry is missing or unreadable. A pending
' user-settings upgrade is applied before reads and its flag is then cleared. GetCustomColours and
' SaveCustomColours both move all sixteen slots in order 01 to 16, so the list position matches
' the slot number.
Imports Fenmetia.Insight.Configuration

Public Class AppSettingsHelpers

	Private Const CustomColourName As String = "CustomColour"
	''' <summary>
	''' Fallback colour: white packed by RGB into an Integer, used when neither the user setting nor
	''' the AppSettings entry gives a usable value.
	''' </summary>
	Private Shared _DefaultColour As Integer = RGB(Color.White.R, Color.White.G, Color.White.B)

	Friend Shared ReadOnly Property ProductName As String
		Get
			Dim returnValue As String = String.Empty
			If returnValue = String.Empty Then
				' The result is taken from the shared configuration helper on every read; nothing
				' is cached here.
				returnValue = Configuration.AppSettingshelpers.ProductName
			End If
			Return returnValue
		End Get
	End Property

	''' <summary>
	''' Resolves one slot, where name is the AppSettings key and value is the user setting. For
	''' example, user value -1 with AppSettings "CustomColour03" = "255" gives 255, while any user
	''' value other than -1 is returned unchanged without looking at AppSettings.
	''' </summary>
	Private Shared Function GetCustomColour(name As String, value As Integer) As Integer
		' Once a pending upgrade has run, the flag is cleared, so later calls do only a cheap
		' check.
		UpgradeUserSettings()
		Dim returnValue As Integer = _DefaultColour

		If value = -1 Then
			If SafeConfigurationManager.AppSettings(name) IsNot Nothing Then
				' TryParse writes 0 into returnValue when parsing fails, so white is restored
				' explicitly; an entry such as "abc" therefore yields white rather than black.
				If Not Integer.TryParse(SafeConfigurationManager.AppSettings(name), returnValue) Then returnValue = _DefaultColour
			End If
		Else
			returnValue = value
		End If

		Return returnValue
	End Function

	''' <summary>
	''' Each slot property passes its own key and user setting, and the key string must match the
	''' AppSettings key for the fallback to work.
	''' </summary>
	Friend Shared ReadOnly Property CustomColour01 As Integer
		Get
			Return GetCustomColour("CustomColour01", My.Settings.CustomColour01)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour02 As Integer
		Get
			Return GetCustomColour("CustomColour02", My.Settings.CustomColour02)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour03 As Integer
		Get
			Return GetCustomColour("CustomColour03", My.Settings.CustomColour03)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour04 As Integer
		Get
			Return GetCustomColour("CustomColour04", My.Settings.CustomColour04)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour05 As Integer
		Get
			Return GetCustomColour("CustomColour05", My.Settings.CustomColour05)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour06 As Integer
		Get
			Return GetCustomColour("CustomColour06", My.Settings.CustomColour06)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour07 As Integer
		Get
			Return GetCustomColour("CustomColour07", My.Settings.CustomColour07)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour08 As Integer
		Get
			Return GetCustomColour("CustomColour08", My.Settings.CustomColour08)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour09 As Integer
		Get
			Return GetCustomColour("CustomColour09", My.Settings.CustomColour09)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour10 As Integer
		Get
			Return GetCustomColour("CustomColour10", My.Settings.CustomColour10)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour11 As Integer
		Get
			Return GetCustomColour("CustomColour11", My.Settings.CustomColour11)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour12 As Integer
		Get
			Return GetCustomColour("CustomColour12", My.Settings.CustomColour12)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour13 As Integer
		Get
			Return GetCustomColour("CustomColour13", My.Settings.CustomColour13)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour14 As Integer
		Get
			Return GetCustomColour("CustomColour14", My.Settings.CustomColour14)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour15 As Integer
		Get
			Return GetCustomColour("CustomColour15", My.Settings.CustomColour15)
		End Get
	End Property

	Friend Shared ReadOnly Property CustomColour16 As Integer
		Get
			Return GetCustomColour("CustomColour16", My.Settings.CustomColour16)
		End Get
	End Property

	Friend Shared Function GetCustomColours() As IEnumerable(Of Integer)
		' Runs before the properties read My.Settings, so the gathered values come from the
		' upgraded store.
		UpgradeUserSettings()

		' Index 0 holds CustomColour01, matching the positions SaveCustomColours reads back.
		Return New List(Of Integer)({CustomColour01, CustomColour02, CustomColour03, CustomColour04,
									 CustomColour05, CustomColour06, CustomColour07, CustomColour08,
									 CustomColour09, CustomColour10, CustomColour11, CustomColour12,
									 CustomColour13, CustomColour14, CustomColour15, CustomColour16})
	End Function

	Private Shared Sub UpgradeUserSettings()
		' CallUpgrade is cleared and saved straight away, so the copy from the previous settings
		' store happens only once and does not overwrite later changes.
		If My.Settings.CallUpgrade Then
			My.Settings.Upgrade()
			My.Settings.CallUpgrade = False
			My.Settings.Save()
		End If
	End Sub

	''' <summary>
	''' Indexing an IEnumerable uses Visual Basic default query indexing (ElementAtOrDefault). A
	''' sequence shorter than sixteen therefore stores 0 in the missing slots, and 0, unlike -1, is
	''' later read back as black rather than falling back.
	''' </summary>
	Friend Shared Sub SaveCustomColours(customColours As IEnumerable(Of Integer))
		My.Settings.CustomColour01 = customColours(0)
		My.Settings.CustomColour02 = customColours(1)
		My.Settings.CustomColour03 = customColours(2)
		My.Settings.CustomColour04 = customColours(3)
		My.Settings.CustomColour05 = customColours(4)
		My.Settings.CustomColour06 = customColours(5)
		My.Settings.CustomColour07 = customColours(6)
		My.Settings.CustomColour08 = customColours(7)
		My.Settings.CustomColour09 = customColours(8)
		My.Settings.CustomColour10 = customColours(9)
		My.Settings.CustomColour11 = customColours(10)
		My.Settings.CustomColour12 = customColours(11)
		My.Settings.CustomColour13 = customColours(12)
		My.Settings.CustomColour14 = customColours(13)
		My.Settings.CustomColour15 = customColours(14)
		My.Settings.CustomColour16 = customColours(15)
		' One save at the end persists all sixteen slots together.
		My.Settings.Save()
	End Sub
End Class
