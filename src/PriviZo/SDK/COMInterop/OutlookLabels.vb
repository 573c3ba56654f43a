' Shared string fields, one per contact phone, date, email, web or address-category property, all
' starting as Nothing. The module constructor runs once, before any field is first read or
' written, calling PriviZo.Startup and then InitializeLabels.
Namespace PriviZo.SDK.COMInterop
    Partial Public Module OutlookLabels
        ''' <summary>
        ''' Fields stay Nothing unless assigned, so readers should not assume a non-empty value.
        ''' </summary>
        Public Anniversary As String
        Public AssistantTelephoneNumber As String
        Public BusinessFaxNumber As String
        Public BusinessTelephoneNumber As String
        Public Business2TelephoneNumber As String
        Public CallbackTelephoneNumber As String
        Public CarTelephoneNumber As String
        Public Home2TelephoneNumber As String
        Public HomeFaxNumber As String
        Public HomeTelephoneNumber As String
        Public ISDNNumber As String
        Public MobileTelephoneNumber As String
        Public OtherFaxNumber As String
        Public PagerNumber As String
        Public PrimaryTelephoneNumber As String
        Public RadioTelephoneNumber As String
        Public TelexNumber As String
        Public TTYTDDTelephoneNumber As String
        Public OtherTelephoneNumber As String

        Public Email1Address As String
        Public Email2Address As String
        Public Email3Address As String
        Public InternetFreeBusyAddress As String
        Public BusinessHomePage As String
        Public WebPage As String

        Public Business As String
        Public Home As String
        Public Other As String

        ''' <summary>
        ''' A module's Sub New acts as a shared constructor, so an exception here makes every later
        ''' access to the module fail.
        ''' </summary>
        Sub New()
            PriviZo.Startup()
            ' Runs only after PriviZo.Startup has returned.
            InitializeLabels()
        End Sub

    End Module
End Namespace
