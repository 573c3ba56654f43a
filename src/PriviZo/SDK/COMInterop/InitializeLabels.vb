Namespace PriviZo.SDK.COMInterop
    Partial Public Module OutlookLabels
        ''' <summary>
        ''' Sets each label from the label text of the same name; a name without a text gives Nothing.
        ''' </summary>
        Private Sub InitializeLabels()
            For Each label As FieldInfo In GetType(OutlookLabels).GetFields()
                label.SetValue(Nothing, LabelTexts.GetString(label.Name))
            Next
        End Sub
    End Module
End Namespace
