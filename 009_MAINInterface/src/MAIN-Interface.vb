' Finds the program's system and data folders on disk and defines the input and output plugin
' templates. Both folder lookups try the DocumentPathAllUsers root first, fall back to
' DocumentPath, and return a path ending in a backslash. Both templates build on clsBaseTemplate
' and report each ImageInfo assignment through OnPropertyChanged with their Guid. The input
' template's ImageInfo never returns Nothing, while the output template's can.
Option Explicit On
Option Infer Off

Imports System.CodeDom.Compiler
Imports System.IO
Imports MAINInterface.TB.FileSystem.Shell32
Imports System.Runtime.InteropServices
Imports MAINInterface.TB.SystemMain
Imports MAINInterface.TB.Projects.PluginManager

Public Class clsHelper



	''' <summary>
	''' DocumentPath is searched only when the first root is missing. If a root exists but has no
	''' folder starting with "_sys", the root itself is returned.
	''' </summary>
	Public Shared Function SysFolder() As String
		' Determine user-directory
		Dim sPath As String = DocumentPathAllUsers()

		If Directory.Exists(sPath) Then
			Dim di As New DirectoryInfo(sPath)
			For Each DiCurrent As DirectoryInfo In di.GetDirectories
				' ToLower makes the prefix test case-insensitive, so "_SYS" or "_system" also
				' match; the first hit in GetDirectories order wins.
				If DiCurrent.Name.ToLower.StartsWith("_sys") Then
					sPath = DiCurrent.FullName
					Exit For
				End If
			Next
		Else
			sPath = TB.SystemMain.modSystem.DocumentPath
			If Directory.Exists(sPath) Then
				Dim di As New DirectoryInfo(sPath)
				For Each DiCurrent As DirectoryInfo In di.GetDirectories
					If DiCurrent.Name.ToLower.StartsWith("_sys") Then
						sPath = DiCurrent.FullName
						Exit For
					End If
				Next
			Else
				sPath = TB.SystemMain.modSystem.DocumentPath() & "_sys"
			End If
		End If

		' Example: a found folder C:\Docs\_sys becomes C:\Docs\_sys\, so callers can append file
		' names directly.
		If Not sPath.EndsWith("\") Then sPath &= "\"
		Return sPath
	End Function

	''' <summary>
	''' Runs the same search as SysFolder, with the prefix "_data" instead of "_sys".
	''' </summary>
	Public Shared Function DataFolder() As String
		' Determine user-directory
		Dim sPath As String = DocumentPathAllUsers()

		If Directory.Exists(sPath) Then
			Dim di As New DirectoryInfo(sPath)
			For Each DiCurrent As DirectoryInfo In di.GetDirectories
				If DiCurrent.Name.ToLower.StartsWith("_data") Then
					sPath = DiCurrent.FullName
					Exit For
				End If
			Next
		Else
			sPath = TB.SystemMain.modSystem.DocumentPath
			If Directory.Exists(sPath) Then
				Dim di As New DirectoryInfo(sPath)
				For Each DiCurrent As DirectoryInfo In di.GetDirectories
					If DiCurrent.Name.ToLower.StartsWith("_data") Then
						sPath = DiCurrent.FullName
						Exit For
					End If
				Next
			Else
				sPath = TB.SystemMain.modSystem.DocumentPath() & "_data"
			End If
		End If

		If Not sPath.EndsWith("\") Then sPath &= "\"
		Return sPath
	End Function

End Class

Namespace TB.Projects.PluginManager


	Public Class clsInputTemplate
		Inherits clsBaseTemplate
		Implements IInput

		Protected _ImageInfo As clsImageInfo
		Public Overridable Property ImageInfo As clsImageInfo Implements IInput.ImageInfo
			Get
				If _ImageInfo Is Nothing Then _ImageInfo = New clsImageInfo
				Return _ImageInfo
			End Get
			Set(value As clsImageInfo)
				_ImageInfo = value
				OnPropertyChanged(Guid, "ImageInfo")
			End Set
		End Property


		Public Sub New()
			MyBase.New()
		End Sub


	End Class


End Namespace


Namespace TB.Projects.PluginManager

	Public Class clsOutputTemplate
		Inherits clsBaseTemplate
		Implements IOut

		Protected _ImageInfo As clsImageInfo
		Public Overridable Property ImageInfo As clsImageInfo Implements IOut.ImageInfo
			Get
				Return _ImageInfo
			End Get
			Set(value As clsImageInfo)
				_ImageInfo = value
				OnPropertyChanged(Guid, "ImageInfo")
			End Set
		End Property

		Public Overridable Property ClientRegion As RectangleF Implements IOut.ClientRegion
			Get
				' The output template reports no measurement area and discards any value assigned
				' to ClientRegion unless a subclass overrides it.
				Return RectangleF.Empty
			End Get
			Set(value As RectangleF)
			End Set
		End Property

		Protected Overrides Sub Dispose(disposing As Boolean)
			If Not disposedValue Then
				If disposing Then
					' Stops the template by clearing Run before it is marked disposed; a second
					' call does nothing.
					Run = False
				End If



			End If
			disposedValue = True
		End Sub


		Public Sub New()
			MyBase.New()
		End Sub


	End Class

End Namespace
