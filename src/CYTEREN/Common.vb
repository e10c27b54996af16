''' <summary>
''' The library's texts, looked up by key in its Texts resources; the default where none is held.
''' </summary>
Public Module Common
    Private ReadOnly m_oTexts As New System.Resources.ResourceManager("CYTEREN.Texts", GetType(Common).Assembly)

    Public Function GetString(ByVal szKey As String, ByVal szDefault As String) As String
        Dim szText As String = Nothing
        Try
            szText = m_oTexts.GetString(szKey)
        Catch ex As System.Resources.MissingManifestResourceException
        End Try
        Return If(szText, szDefault)
    End Function
End Module
