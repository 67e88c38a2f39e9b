Imports System.Reflection
Imports System.IO

Namespace CALNELIA.Assemblies
    ''' <summary>
    ''' Contains a collection of extension methodes to get the assembly information
    ''' </summary>
    ''' <remarks></remarks>
    Public Class AssemblyInformation


        ''' <summary>
        ''' Gets the title.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetTitle() As String
            ' The parameterless overloads read the assembly that contains this class, not
            ' necessarily the entry executable. They have no Try, so errors propagate. The first
            ' matching attribute wins, and a missing one gives "".
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyTitleAttribute Then
                    Return (DirectCast(attributes(i), AssemblyTitleAttribute)).Title
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the title.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the title.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetTitle(assembly As Assembly) As String
            ' Any failure, including Nothing for assembly, returns "". This looks the same as a
            ' missing attribute.
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyTitleAttribute Then
                        Return (DirectCast(attributes(i), AssemblyTitleAttribute)).Title
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the description.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDescription() As String
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyDescriptionAttribute Then
                    Return (DirectCast(attributes(i), AssemblyDescriptionAttribute)).Description
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the description.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the description.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetDescription(assembly As Assembly) As String
            Try
                ' The loop returns on its first pass. It yields the first description, or falls
                ' through to "" when there is none.
                For Each attr As AssemblyDescriptionAttribute In Attribute.GetCustomAttributes(assembly).OfType(Of AssemblyDescriptionAttribute)()
                    Return attr.Description
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the company.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCompany() As String
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyCompanyAttribute Then
                    Return (DirectCast(attributes(i), AssemblyCompanyAttribute)).Company
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the company.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the copyright.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCompany(assembly As Assembly) As String
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyCompanyAttribute Then
                        Return (DirectCast(attributes(i), AssemblyCompanyAttribute)).Company
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the short version.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetShortVersion(assembly As Assembly) As String
            Try
                Return assembly.GetName().Version.Major & "." & assembly.GetName().Version.Minor
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the short version.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetShortVersion() As String
            Try
                ' GetName is called twice. Both calls describe the same assembly, so the two parts
                ' always match.
                Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the version.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetVersion() As Version
            ' Unlike GetShortVersion there is no Try here, so exceptions propagate. This is the
            ' AssemblyVersion, which can differ from the file version returned by GetFileVersion.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        End Function

        ''' <summary>
        ''' Gets the version.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the version.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetVersion(assembly As Assembly) As Version
            ' Nothing for assembly throws here instead of returning a default.
            Return assembly.GetName().Version
        End Function

        ''' <summary>
        ''' Gets the configuration.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetConfiguration() As String
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyConfigurationAttribute Then
                    Return (DirectCast(attributes(i), AssemblyConfigurationAttribute)).Configuration
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the configuration.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the configuration.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetConfiguration(assembly As Assembly) As String
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyConfigurationAttribute Then
                        Return (DirectCast(attributes(i), AssemblyConfigurationAttribute)).Configuration
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the product.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetProduct() As String
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyProductAttribute Then
                    Return (DirectCast(attributes(i), AssemblyProductAttribute)).Product
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the product.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the product.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetProduct(assembly As Assembly) As String
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyProductAttribute Then
                        Return (DirectCast(attributes(i), AssemblyProductAttribute)).Product
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the copyright.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCopyright() As String
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyCopyrightAttribute Then
                    Return (DirectCast(attributes(i), AssemblyCopyrightAttribute)).Copyright
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the copyright.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the copyright.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCopyright(assembly As Assembly) As String
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyCopyrightAttribute Then
                        Return (DirectCast(attributes(i), AssemblyCopyrightAttribute)).Copyright
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the trademark.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetTrademark() As String
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyTrademarkAttribute Then
                    Return (DirectCast(attributes(i), AssemblyTrademarkAttribute)).Trademark
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the trademark.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the trademark.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetTrademark(assembly As Assembly) As String
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyTrademarkAttribute Then
                        Return (DirectCast(attributes(i), AssemblyTrademarkAttribute)).Trademark
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets the culture.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCulture() As String
            ' An empty result means either no attribute or a neutral culture, and the two are not
            ' distinguished.
            Dim attributes As Attribute() = Attribute.GetCustomAttributes(System.Reflection.Assembly.GetExecutingAssembly())
            For i As Integer = 0 To attributes.Length - 1
                If TypeOf attributes(i) Is AssemblyCultureAttribute Then
                    Return (DirectCast(attributes(i), AssemblyCultureAttribute)).Culture
                End If
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Gets the culture.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the culture.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetCulture(assembly As Assembly) As String
            Try
                Dim attributes As Attribute() = Attribute.GetCustomAttributes(assembly)
                For i As Integer = 0 To attributes.Length - 1
                    If TypeOf attributes(i) Is AssemblyCultureAttribute Then
                        Return (DirectCast(attributes(i), AssemblyCultureAttribute)).Culture
                    End If
                Next
                Return ""
            Catch
                Return ""
            End Try
        End Function


        ''' <summary>
        ''' Gets the file version.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetFileVersion() As Version
            Return Attribute.GetCustomAttributes([Assembly].GetExecutingAssembly()) _
                .OfType(Of AssemblyFileVersionAttribute)() _
                .Select(Function(att) New Version(att.Version)) _
                .FirstOrDefault()
        End Function

        ''' <summary>
        ''' Gets the file version.
        ''' </summary>
        ''' <param name="assembly">The assembly from which to get the file version.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetFileVersion(assembly As Assembly) As Version
            Try
                ' Here an unparsable file version returns Nothing, the same as a missing
                ' attribute.
                Return Attribute.GetCustomAttributes(assembly) _
                    .OfType(Of AssemblyFileVersionAttribute)() _
                    .Select(Function(att) New Version(att.Version)) _
                    .FirstOrDefault()
            Catch
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Gets the path of application.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetApplicationPath() As String
            ' CodeBase keeps the original location even when the assembly is shadow-copied;
            ' Location would point into the cache.
            Dim exePath As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase

            Dim uriBuilder As New System.UriBuilder(exePath)
            Dim localPath As String = System.Uri.UnescapeDataString(uriBuilder.Path)

            Return Path.GetDirectoryName(localPath)
        End Function

        ''' <summary>
        ''' Gets the local uri relative from the entry assembly. Ex. input = "." output = ".../bin/debug". Input="/images/person.png" output = ".../bin/debug/images/person.png"
        ''' </summary>
        ''' <param name="relativePath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetAbsolutePackageUri(relativePath As String) As Uri
            Dim executingAssembly = System.Reflection.Assembly.GetExecutingAssembly()

            ' remove the leading slash if it is there
            If relativePath.StartsWith("/") Then
                ' relativePath must not be Nothing, or StartsWith throws. Stripping one leading
                ' slash avoids "component//" in the result.
                relativePath = relativePath.Substring(1)
            End If

            Dim uriStr = "pack://application:,,,/" & executingAssembly.GetName().Name & ";component/" & relativePath
            Return New Uri(uriStr, UriKind.Absolute)
        End Function
    End Class
End Namespace
