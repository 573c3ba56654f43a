Namespace PriviZo
    Public Module SdkStartup
        ''' <summary>
        ''' The SDK's label texts, the string resource Labels.resx built into this assembly.
        ''' </summary>
        Friend LabelTexts As ResourceManager

        ''' <summary>
        ''' Loads what the SDK's parts read, so it must run before any of them is initialized.
        ''' </summary>
        Public Sub Startup()
            LabelTexts = New ResourceManager("Labels", GetType(SdkStartup).Assembly)
        End Sub
    End Module
End Namespace
