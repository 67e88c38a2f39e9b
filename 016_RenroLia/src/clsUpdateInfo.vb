Imports System.Web.UI

''' <summary>
''' clsWindowsControl walks these public fields and their public fields by reflection. Each pair
''' becomes a control named like "SoftwareInfo_Title", so renaming a field renames its controls.
''' </summary>
Public Class clsUpdateInfo
    Inherits Page

    ' ####### Klassen #######

    Public Class BasicInfoClass
        Public FileName As String
        Public ProductVersion As Version
        Public Title As String
    End Class

    ''' <summary>
    ''' Inherits FileName, ProductVersion and Title from BasicInfoClass, so ComputerInfoClass has
    ''' those fields too.
    ''' </summary>
    Public Class SoftwareInfoClass
        Inherits BasicInfoClass
        Public BaseDirectory As String
        Public Comments As String
        Public AssemblyVersion As Version
        Public History As String
    End Class

    Public Class DeviceInfoClass
        Public Name As String
        Public Version As Version
        Public PersonalCode As String
        ''' <summary>
        ''' The brackets let the keyword Class serve as a field name.
        ''' </summary>
        Public [Class] As String
    End Class

    Public Class ComputerInfoClass
        Inherits BasicInfoClass
        Public OperatingSystem As String
        Public InternalIp As String
    End Class

    Public Class WebInfoClass
        Public Name As String
        Public Browser As String
        Public ExternalIp As String
    End Class

    ' ####### Eigenschaften #######

    Public Shadows ReadOnly Property Version As Version
        Get
            ' Shadows hides Page's member of the same name, and each call builds a new 1.0.0.0.
            Return New Version(1, 0, 0, 0)
        End Get
    End Property
    Public SoftwareInfo As New SoftwareInfoClass
    ''' <summary>
    ''' Reuses SoftwareInfoClass, so ModuleInfo has exactly the same fields as SoftwareInfo.
    ''' </summary>
    Public ModuleInfo As New SoftwareInfoClass
    Public DeviceInfo As New DeviceInfoClass
    Public ComputerInfo As New ComputerInfoClass
    Public WebInfo As New WebInfoClass

    Public Sub New()
        ' AssemblyVersion and all string fields stay Nothing until they are assigned.
        SoftwareInfo.ProductVersion = New Version(0, 0, 0, 0)
        ModuleInfo.ProductVersion = New Version(0, 0, 0, 0)
        DeviceInfo.Version = New Version(0, 0, 0, 0)
        ComputerInfo.ProductVersion = New Version(0, 0, 0, 0)
    End Sub

End Class
