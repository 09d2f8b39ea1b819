''' <summary>
''' Windows Forms dialog that takes a surname, name, birthplace, birth date and sex, and shows the
''' fiscal code computed from them. The constructor places each input beside its caption in a
''' two-column table. The Calcola button copies the inputs into a DatiPersona, resolves the
''' birthplace code and province through the CodiceFiscale held in [Class], and then asks that
''' object for the code. Closing the form reports back through the same object, so [Class] must be
''' assigned before the button is used or the form is closed.
''' </summary>
Public Class CodFisc_form
    Inherits System.Windows.Forms.Form

    Friend [Class] As CodiceFiscale
    Friend Label_Dalvotec As New System.Windows.Forms.Label With {.AutoSize = True}
    Friend TextBox_Cognome As New System.Windows.Forms.TextBox
    Friend TextBox_Nome As New System.Windows.Forms.TextBox
    Friend TextBox_Comune As New System.Windows.Forms.TextBox
    Friend TextBox_Provincia As New System.Windows.Forms.TextBox With {.ReadOnly = True}
    Friend DateTimePicker_DataNascita As New System.Windows.Forms.DateTimePicker
    Friend ComboBox_Sesso As New System.Windows.Forms.ComboBox With {.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList}
    Friend WithEvents Button_Calcola As New System.Windows.Forms.Button With {.Text = "Calcola"}
    Friend TextBox_CodiceFiscale As New System.Windows.Forms.TextBox With {.ReadOnly = True, .Width = 150}

    Public Sub New()
        Dim Tabella As New System.Windows.Forms.TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True}
        ' Captions pair with Controlli by index, and the loop runs to the end of Controlli, so
        ' this array must be at least as long. The empty entries leave the button and the last
        ' label without a caption.
        Dim Etichette() As String = {"Cognome", "Nome", "Comune", "Provincia", "Data di nascita", "Sesso", "", "Codice fiscale", ""}
        Dim Controlli() As System.Windows.Forms.Control = {TextBox_Cognome, TextBox_Nome, TextBox_Comune, TextBox_Provincia, _
            DateTimePicker_DataNascita, ComboBox_Sesso, Button_Calcola, TextBox_CodiceFiscale, Label_Dalvotec}

        For i As Integer = 0 To UBound(Controlli)
            ' Adding a caption and then its control fills the two columns row by row, so each
            ' control sits to the right of its caption.
            Tabella.Controls.Add(New System.Windows.Forms.Label With {.Text = Etichette(i), .AutoSize = True})
            Tabella.Controls.Add(Controlli(i))
        Next

        ComboBox_Sesso.Items.Add(CodiceFiscale.SessoType.Maschio)
        ComboBox_Sesso.Items.Add(CodiceFiscale.SessoType.Femmina)
        ' Selecting the first item makes Maschio the default, so Calcola has a sex even if the
        ' user never opens the list.
        ComboBox_Sesso.SelectedIndex = 0

        Text = "Codice fiscale"
        Controls.Add(Tabella)
    End Sub

    Friend Sub ShowTaskBar(ByVal Mostra As Boolean)
        ShowInTaskbar = Mostra
    End Sub

    Private Sub Button_Calcola_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button_Calcola.Click
        Dim Dati As New CodiceFiscale.DatiPersona

        Dati.Cognome = TextBox_Cognome.Text
        Dati.Nome = TextBox_Nome.Text
        Dati.DataNascita = DateTimePicker_DataNascita.Value
        Dati.Sesso = ComboBox_Sesso.SelectedItem
        Dati.LuogoNascita.Comune = TextBox_Comune.Text
        ' Provincia is passed by reference, so the lookup by the comune name alone fills it in,
        ' and it is shown below. In the tests, ROMA gives RM.
        Dati.LuogoNascita.Codice = [Class].RestituisciCodicebyComune_(Dati.LuogoNascita.Comune, Dati.LuogoNascita.Provincia)

        TextBox_Provincia.Text = Dati.LuogoNascita.Provincia
        TextBox_CodiceFiscale.Text = [Class].CalcolaCodiceFiscale(Dati)
    End Sub

    Private Sub CodFisc_form_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' This tells the owner that the dialog is closing. The tests show that the tag
        ' CodiceFiscale is what makes it raise ChiusuraLayout.
        [Class].Event_SendLayoutClosing("CodiceFiscale")
    End Sub

End Class
