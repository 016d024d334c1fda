Namespace Licensing
Friend Class ActivationForm

    Dim info1 As String = StringTable.InfoText1()
    Dim info2 As String = StringTable.InfoText2()
    Dim info3 As String = StringTable.InfoText3()
    Dim info4 As String = StringTable.InfoText4()
    Dim info5 As String = StringTable.InfoText5()
    Dim info6 As String = StringTable.InfoText6()
    ''' <summary>
    ''' Has no initializer, so it is Nothing until assigned.
    ''' </summary>
    Public strContents As String
    Dim info7 As String = StringTable.InfoText7()

    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        ' Field initializers, including the StringTable calls above, run after this call and
        ' before InitializeComponent.
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
End Namespace
