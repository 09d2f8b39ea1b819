''' <summary>
''' xUnit tests that drive one CodiceFiscale instance through place lookups, code calculation,
''' reverse decoding, the partita IVA check and the dialog. They pin down concrete results. ROMA
''' maps to H501 in RM. A failed lookup yields Nothing instead of throwing. A surname that is too
''' short raises Errors and returns Nothing. ChiusuraLayout fires once per matching close request.
''' The Layout test reaches into the open form's Friend controls to fill it in and submit it.
''' </summary>
Public Class CodiceFiscaleTests

    Private Calcolo As New CodiceFiscale

    <Fact> Public Sub Comuni()
        Assert.Contains(Calcolo.getComuni(), Function(Dettagli) Dettagli.Comune = "ROMA")
        Assert.Equal("H501", Calcolo.get_CodiceComune("Roma ", "rm"))
        Assert.Null(Calcolo.get_CodiceComune("ROMA", "MI"))
        Assert.Equal("MILANO", Calcolo.IntelliSenseComuni("mil").Comune)
        Assert.Null(Calcolo.IntelliSenseComuni("xyz").Codice)
    End Sub

    ''' <summary>
    ''' This fills the implicit return variable Persona field by field, and of the birthplace it
    ''' sets only the code.
    ''' </summary>
    Private Function Persona(Cognome, Nome, DataNascita, Sesso, Codice) As CodiceFiscale.DatiPersona
        Persona.Cognome = Cognome
        Persona.Nome = Nome
        Persona.DataNascita = DataNascita
        Persona.Sesso = Sesso
        Persona.LuogoNascita.Codice = Codice
    End Function

    <Fact> Public Sub CalcolaCodiceFiscale()
        Assert.Equal("RSSMRA80A01H501U", Calcolo.CalcolaCodiceFiscale(Persona("Rossi", "Mario", #1/1/1980#, CodiceFiscale.SessoType.Maschio, "H501")))
        ' A two-letter surname is padded with X to give FOX, and a woman's day has 40 added, so 15
        ' becomes 55.
        Assert.Equal("FOXFNC90C55F205Q", Calcolo.CalcolaCodiceFiscale(Persona("FO", "FRANCESCA", #3/15/1990#, CodiceFiscale.SessoType.Femmina, "F205")))

        Dim Messaggio As String = Nothing
        ' This captures the message raised through Errors so that the rejection text can be
        ' checked.
        AddHandler Calcolo.Errors, Sub(Description) Messaggio = Description
        Assert.Null(Calcolo.CalcolaCodiceFiscale(Persona("R", "MARIO", #1/1/1980#, CodiceFiscale.SessoType.Maschio, "H501")))
        Assert.Equal("Il cognome deve essere lungo almeno due caratteri!", Messaggio)
    End Sub

    <Fact> Public Sub CalcolaDatiUtente()
        Dim Dati = Calcolo.CalcolaDatiUtente("RSSMRA80A01H501U")
        Assert.Equal(CodiceFiscale.SessoType.Maschio, Dati.Sesso)
        Assert.Equal(#1/1/1980#, Dati.DataNascita)
        Assert.Equal({"ROMA", "RM", "H501"}, {Dati.LuogoNascita.Comune, Dati.LuogoNascita.Provincia, Dati.LuogoNascita.Codice})
    End Sub

    <Fact> Public Sub VerificaPartitaIVA()
        Assert.True(Calcolo.VerificaPartitaIVA("01234567897"))
        Assert.False(Calcolo.VerificaPartitaIVA("01234567898"))
        Assert.False(Calcolo.VerificaPartitaIVA(" "))
    End Sub

    <Fact> Public Sub Layout()
        Dim Chiusure As Integer = 0
        AddHandler Calcolo.ChiusuraLayout, Sub() Chiusure += 1
        Calcolo.VisualizzaLayout()
        ' The test takes the dialog to be the first open form in the process.
        Dim Form As CodFisc_form = System.Windows.Forms.Application.OpenForms(0)
        Form.TextBox_Cognome.Text = "ROSSI"
        Form.TextBox_Nome.Text = "MARIO"
        Form.TextBox_Comune.Text = "ROMA"
        Form.DateTimePicker_DataNascita.Value = #1/1/1980#
        Form.Button_Calcola.PerformClick()
        Assert.Equal("RSSMRA80A01H501U", Form.TextBox_CodiceFiscale.Text)
        Assert.Equal("RM", Form.TextBox_Provincia.Text)

        ' Only the CodiceFiscale tag raises ChiusuraLayout, and the empty tag leaves the count at
        ' zero.
        Calcolo.Event_SendLayoutClosing("")
        Assert.Equal(0, Chiusure)
        Calcolo.Event_SendLayoutClosing("CodiceFiscale")
        Assert.Equal(1, Chiusure)
        ' Closing the form sends the same request from its FormClosing handler, and ChiudiLayout
        ' then adds one more, bringing the count to 3.
        Form.Close()
        Assert.Equal(2, Chiusure)
        Calcolo.ChiudiLayout()
        Assert.Equal(3, Chiusure)
    End Sub

End Class
