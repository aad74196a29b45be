Imports System.Globalization
Imports System.Resources

Namespace Global.Telbebex.Resources
    ''' <summary>
    ''' The program's resource strings, in English (Dictionary.resx) and Bulgarian
    ''' (Dictionary.bg.resx), looked up in the language of Culture.
    ''' </summary>
    Public Class Dictionary
        Public Shared Culture As CultureInfo = CultureInfo.CurrentUICulture
        Private Shared ReadOnly m_resources As New ResourceManager("Telbebex.Data.Dictionary", GetType(Dictionary).Assembly)

        Public Shared Function GetResource(ByVal name As String) As String
            Return m_resources.GetString(name, Culture)
        End Function
    End Class
End Namespace
