''' <summary>
''' The phone's part: creates the app and runs it on the stand-in phone, with the console as its
''' screen and the typed lines as its touches.
''' </summary>
Module Program
    Function Main() As Integer
        Return WindowsPhone.Phone.Run(New Arbeidstid.App, Console.In, Console.Out)
    End Function
End Module
