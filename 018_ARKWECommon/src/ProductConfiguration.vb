Imports System.IO
Imports System.Xml.Serialization

Namespace Global.ProductConfiguration

    ''' <summary>
    ''' Shape of ARKWEConfiguration.xml, the same file and element that 023's Product and LicenseInfo
    ''' read: the user data folder chosen on the licence screen.
    ''' </summary>
    <Serializable(), XmlRoot()> _
    Public Class Configuration
        <XmlElement("CommonAppDataPath")> _
        Public CommonAppPath As String
    End Class

    ''' <summary>
    ''' The one configuration of the process, kept in ARKWEConfiguration.xml at
    ''' mGlob.ConfigurationFilePath (the InstallState data folder). Failures are logged, never
    ''' raised.
    ''' </summary>
    Public NotInheritable Class ConfigurationManager
        Public Shared ProductConfig As New Configuration()

        Public Shared Sub Serialize()
            Try
                If ProductConfig IsNot Nothing Then
                    Using stream As New FileStream(ARKWECommon.mGlob.ConfigurationFilePath, FileMode.Create)
                        Dim serializer As New XmlSerializer(GetType(Configuration))
                        serializer.Serialize(stream, ProductConfig)
                    End Using
                End If
            Catch ex As Exception
                ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "ProductConfiguration", "Serialize")
            End Try
        End Sub

        ''' <summary>
        ''' Starts from an empty configuration, so a missing or unreadable file leaves
        ''' CommonAppPath Nothing.
        ''' </summary>
        Public Shared Sub Deserialize()
            Try
                ProductConfig = New Configuration()
                If File.Exists(ARKWECommon.mGlob.ConfigurationFilePath) Then
                    Using stream As New FileStream(ARKWECommon.mGlob.ConfigurationFilePath, FileMode.Open, FileAccess.Read)
                        Dim serializer As New XmlSerializer(GetType(Configuration))
                        ProductConfig = CType(serializer.Deserialize(stream), Configuration)
                    End Using
                End If
            Catch ex As Exception
                ARKWECommon.mGlob.WriteToLog(Err.Number, ex.Message, "ProductConfiguration", "Deserialize")
            End Try
        End Sub
    End Class

End Namespace
