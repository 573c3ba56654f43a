''' <summary>
''' Prints the name and text of each Outlook contact field label.
''' </summary>
Module Program
    Sub Main()
        For Each label In GetType(OutlookLabels).GetFields()
            Console.WriteLine("{0}: {1}", label.Name, label.GetValue(Nothing))
        Next
    End Sub
End Module
