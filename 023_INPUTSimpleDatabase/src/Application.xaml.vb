' Holds application-wide shared state: the currently selected item, a list of search frequency
' values, and two pages that are each created on first access and reused afterwards.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports TB.SimpleTransmitterDatabase
Imports TB_Language_Editor.TB.SystemMain.Language


Partial Public Class Application

    Public Shared CurrentSelectedSimpleItem As fSimpleItemSet

    ''' <summary>
    ''' List of double for a search item 
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared LSearchFrequencyItems As New List(Of Double)

    ''' <summary>
    ''' Show pages
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _PageDatabaseView As PageDatabaseView2014
    Public Shared ReadOnly Property PageDatabaseViewInstance() As PageDatabaseView2014
        Get
            ' The page is created only on the first request and then returned unchanged, so state
            ' held by the page instance survives navigating away and back.
            If _PageDatabaseView Is Nothing Then
                _PageDatabaseView = New PageDatabaseView2014
            End If
            Return _PageDatabaseView
        End Get
    End Property

    Private Shared _PageSearchStart As PageSearchStart
    Public Shared ReadOnly Property PageSearchStartInstance() As PageSearchStart
        Get
            If _PageSearchStart Is Nothing Then
                _PageSearchStart = New PageSearchStart
            End If
            Return _PageSearchStart
        End Get
    End Property

End Class
