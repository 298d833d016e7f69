' Loads strings, icons and bitmaps from an embedded resource set, keyed by enum member names;
' lookup errors go to a message box rather than to the caller.
Imports System.Resources

Public Class Res

	Private m_ResMan As ResourceManager

	Public Sub New(ByVal ResName As String)
		' Lookups use the assembly that defines Res, so ResName must name a resource set embedded
		' there.
		m_ResMan = New ResourceManager(ResName, Me.GetType.Assembly)
	End Sub

	'Verwendung: GetText(Res.Text.KeyRes, "arg0", "arg1",...)
	Public Function GetText(ByVal ResText As Res.Text, ByVal ParamArray arg() As String) As String

		Dim KeyRes As String = XStr(ResText)
		Try
			' A stored pattern "{0} missing" with arg "a.dll" yields "a.dll missing"; a format
			' error leaves the result Nothing.
			GetText = String.Format(KeyRes, arg)
		Catch Ex As Exception
			MsgBox("Fehler bei ResourceText '" & _
			   ResText.ToString & "'." & Environment.NewLine & Environment.NewLine & Ex.ToString)
		End Try

	End Function

	Public Function GetIcon(ByVal ResIcon As Res.enmResIcon) As System.Drawing.Icon
		Dim KeyRes As String = ResIcon.ToString
		Try
			' A missing key yields Nothing, which CType passes through silently; an object of
			' another type throws and is reported.
			GetIcon = CType(m_ResMan.GetObject(KeyRes), System.Drawing.Icon)
		Catch Ex As Exception
			MsgBox("Fehler bei ResourceIcon '" & _
			   KeyRes & "'." & Environment.NewLine & Environment.NewLine & Ex.ToString)
		End Try
	End Function

	Public Function GetBitmap(ByVal ResBitmap As Res.enmResBitmap) As System.Drawing.Bitmap
		Dim KeyRes As String = ResBitmap.ToString
		Try
			GetBitmap = CType(m_ResMan.GetObject(KeyRes), System.Drawing.Bitmap)
		Catch Ex As Exception
			MsgBox("Fehler bei ResourceBitmap '" & _
			   KeyRes & "'." & Environment.NewLine & Environment.NewLine & Ex.ToString)
		End Try
	End Function

	Private Function XStr(ByVal ResText As Res.Text) As String

		Dim KeyRes As String = ResText.ToString
		Try
			XStr = m_ResMan.GetObject(KeyRes).ToString()
		Catch Ex As Exception
			MsgBox("Fehler bei ResourceText '" & _
			   KeyRes & "'." & Environment.NewLine & Ex.ToString)
			' A missing key makes ToString fail on Nothing, so this placeholder is returned.
			XStr = "ResourceText(" & KeyRes & ")"
		End Try

	End Function

#Region " Ressource "

	'Verwendung: m_Res.GetText(Res.Text.KeyRes)
	Public Enum Text
		''' <summary>
		''' Member names are the resource keys, so renaming one breaks its lookup.
		''' </summary>
		WordError
		FoldernamePlugins
		ErrFileIsNotExisting
		ErrACTApplicationIsNotInstalled
		ErrFolderIsNotExisting
		ErrACTApplicationIsRunning
		ErrPluginNotCopied
		ErrPluginNotRemoved
		MsgFileIsNotExisting
		MsgPressEnter
		MsgPluginInstalled
		MsgInstallingPlugin
		MsgRemovingPlugin
		MsgPluginRemoved
	End Enum

	'Verwendung: m_Res.GetIcon(Res.enmResIcon.KeyRes)
	Public Enum enmResIcon
		icoMSLogo
		icoPlugin
	End Enum

	Public Enum enmResBitmap
		Leer
	End Enum

#End Region

End Class
