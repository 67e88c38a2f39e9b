' Holds the settings for a copy run as fields with defaults: include patterns of '*.*' with empty
' excludes, four threads, a 4 KB buffer, and subfolder, force and purge copying switched on. Each
' String and Integer setter assigns under SyncLock on the instance, while the getters and the
' Boolean setters use no lock. ProcessFileCopy inherits it, and its ProcessFile writes nBufferSize
' for each file it copies.
Namespace vXCopy
Public Class CmdLineSettingLib
    Private _fromFolder As String = ""
    Private _destFolder As String = ""
    Private _fromFile As String = ""
    Private _destFile As String = ""
    ''' <summary>
    ''' The exclude strings start empty beside the '*.*' includes; no setter validates a pattern, so
    ''' any string, including Nothing, is stored as given.
    ''' </summary>
    Private _includeFiles As String = "*.*"
    Private _excludeFiles As String = ""
    Private _includeFolders As String = "*.*"
    Private _excludeFolders As String = ""
    Private _maxthreads As Integer = 4
    Private _nBufferSize As Integer = 1024 * 4
    Private _copySubFolder As Boolean = True
    Private _forceCopy As Boolean = True
    Private _purgeCopy As Boolean = True

    ' Properties to copy source folder (from) 
    Public Property fromFolder() As String
        Get
            Return _fromFolder
        End Get
        Set(value As String)
            ' The lock orders writers that also lock this instance; a getter can still run during
            ' a set and sees either the old or the new reference.
            SyncLock (Me)
                _fromFolder = value
            End SyncLock
        End Set
    End Property

    ' Properties to copy destination folder (to)
    Public Property destFolder() As String
        Get
            Return _destFolder
        End Get
        Set(value As String)
            SyncLock (Me)
                _destFolder = value
            End SyncLock
        End Set
    End Property

    ' Properties to copy source file (from...)
    Public Property fromFile As String
        Get
            Return _fromFile
        End Get
        Set(value As String)
            SyncLock (Me)
                _fromFile = value
            End SyncLock
        End Set
    End Property

    ' Properties to copy destination file(to...)
    Public Property destFile As String
        Get
            Return _destFile
        End Get
        Set(value As String)
            SyncLock (Me)
                _destFile = value
            End SyncLock
        End Set
    End Property

    ' Properties to filter Includes files in list
    Public Property IncludeFiles() As String
        Get
            Return _includeFiles
        End Get
        Set(value As String)
            SyncLock (Me)
                _includeFiles = value
            End SyncLock
        End Set
    End Property

    ' Properties to filter Includes folders in list
    Public Property IncludeFolders() As String
        Get
            Return _includeFolders
        End Get
        Set(value As String)
            SyncLock (Me)
                _includeFolders = value
            End SyncLock
        End Set
    End Property

    ' Properties to filter excludes files in list
    Public Property ExcludeFiles() As String
        Get
            Return _excludeFiles
        End Get
        Set(value As String)
            SyncLock (Me)
                _excludeFiles = value
            End SyncLock
        End Set
    End Property

    ' Properties to filter excludes folders in list
    Public Property ExcludeFolders() As String
        Get
            Return _excludeFolders
        End Get
        Set(value As String)
            SyncLock (Me)
                _excludeFolders = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' No range check, so zero or negative counts are kept as given.
    ''' </summary>
    Public Property MaxThreads() As Integer
        Get
            Return _maxthreads
        End Get
        Set(value As Integer)
            SyncLock (Me)
                _maxthreads = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Overwritten for each file by ProcessFileCopy with GetChunkSize of the source length: 500
    ''' bytes gives 500, 1500 gives 1024, 5000 falls through to the 4096 default, 200000 gives 8192,
    ''' 2000000 gives 16384, and an empty file gives 0.
    ''' </summary>
    Public Property nBufferSize() As Integer
        Get
            Return _nBufferSize
        End Get
        Set(value As Integer)
            SyncLock (Me)
                _nBufferSize = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' These three setters skip the SyncLock that the properties above use.
    ''' </summary>
    Public Property copySubFolder() As Boolean
        Get
            Return _copySubFolder
        End Get
        Set(value As Boolean)
            _copySubFolder = value
        End Set
    End Property

    Public Property ForceCopy() As Boolean
        Get
            Return _forceCopy
        End Get
        Set(value As Boolean)
            _forceCopy = value
        End Set
    End Property

    Public Property PurgeCopy() As Boolean
        Get
            Return _purgeCopy
        End Get
        Set(value As Boolean)
            _purgeCopy = value
        End Set
    End Property

End Class
End Namespace
