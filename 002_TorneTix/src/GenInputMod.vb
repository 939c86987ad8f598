''' <summary>
''' Text-input prompt helpers.
''' </summary>
Public Module GenInputMod

#Region "Pop-Up Window"
    ''' <summary>
    ''' Calls up a GenInputCls
    ''' </summary>
    ''' <param name="PmtStr">String to Describe the Input</param>
    ''' <param name="TitStr">Title for the Window</param>
    ''' <param name="DefStr">Default String</param>
    ''' <param name="CorPnt">Corner Point Top Left Corner to Place Window</param>
    ''' <returns>String</returns>
    Public Function InputWindow(ByVal PmtStr As String, ByVal TitStr As String, _
            ByVal DefStr As String, ByVal CorPnt As Point) As String

        Dim WinStr As String = ""

        ' Uses the Visual Basic InputBox rather than GenInputCls. Cancel returns an empty string,
        ' and CorPnt sets the window position.
        WinStr = InputBox(PmtStr, TitStr, DefStr, CorPnt.X, CorPnt.Y)
        Return WinStr

    End Function

#End Region

End Module
