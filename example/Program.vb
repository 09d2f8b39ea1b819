' Example host of the CodiceFiscale dialog.
Module Program

    WithEvents Calcolo As New JalbeNia.Business.DF_CodiceFiscale.CodiceFiscale

    Sub Main()
        Calcolo.VisualizzaLayout()
        ' Application.Run with no form keeps the message loop going until ExitThread is called
        ' from the ChiusuraLayout handler below.
        System.Windows.Forms.Application.Run()
    End Sub

    Sub Calcolo_Errors(ByVal Description As String) Handles Calcolo.Errors
        Console.WriteLine(Description)
    End Sub

    Sub Calcolo_ChiusuraLayout() Handles Calcolo.ChiusuraLayout
        ' This ends the loop started in Main.
        System.Windows.Forms.Application.ExitThread()
    End Sub

End Module
