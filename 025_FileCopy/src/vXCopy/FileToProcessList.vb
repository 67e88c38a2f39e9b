Namespace vXCopy
''' <summary>
''' Wraps a list of FileToProcess. The constructor always creates an empty list, and the setter
''' replaces the reference it holds.
''' </summary>
Friend Class FileToProcessList        'Collection of Files to Copy 

#Region "Definitions"        'Declare the variables in the Class 
    Private _filesList As List(Of FileToProcess)    'List of Files to to process 
#End Region

#Region "Properties"
    Public Property FilesList() As List(Of FileToProcess)
        Get
            Return _filesList
        End Get
        Set(ByVal value As List(Of FileToProcess))
            _filesList = value
        End Set
    End Property

#End Region

#Region "New Class"        'Define the new Class when started (new) 
    Sub New()
        _filesList = Nothing
        _filesList = New List(Of FileToProcess)        ' Create the new list of Object of Files to process  
    End Sub
#End Region

End Class
End Namespace
