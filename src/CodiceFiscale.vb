''' <summary>
''' Builds a personal code from surname, name, birth date, sex and birthplace code, and derives sex,
''' birth date and birthplace back from a code, by delegating to module-level routines. Input is
''' validated first, and each rejection is reported through the Errors event with an Italian message
''' rather than by exception. Most public methods run under On Error Resume Next, so runtime errors
''' inside them are skipped instead of reaching the caller. The class also holds one CodFisc_form,
''' which VisualizzaLayout rebuilds and shows and ChiudiLayout disposes before raising
''' ChiusuraLayout.
''' </summary>
Public Class CodiceFiscale

    '----------  structures  ----------
    Public Structure DatiPersona
        Dim Cognome As String
        Dim Nome As String
        Dim DataNascita As Date
        ''' <summary>
        ''' SessoType has no zero member, so a default-initialised structure holds 0 here, which
        ''' CalcolaCodiceFiscale treats as female.
        ''' </summary>
        Dim Sesso As SessoType
        Dim LuogoNascita As DettagliComune
    End Structure

    Public Structure DettagliComune
        Dim Comune As String
        Dim Provincia As String
        Dim CAP As String
        Dim Codice As String
    End Structure

    '----------  enums  ----------
    Public Enum SessoType
        Maschio = 1
        Femmina = 2
    End Enum

    '----------  delegates  ----------
    Delegate Sub ChiusuraLayoutEventHandler()
    Delegate Sub ErrorsEventHandler(ByVal Description As String)

    '----------  events  ----------
    Public Event ChiusuraLayout As ChiusuraLayoutEventHandler
    ''' <summary>
    ''' Raised with a human-readable message whenever validation rejects input; the rejecting method
    ''' then returns Nothing or False.
    ''' </summary>
    Public Event Errors As ErrorsEventHandler

    '----------  variables  ----------
    Private MyCodFisc_form As New CodFisc_form

    '----------  methods  ----------
    Public Function get_CodiceComune(ByVal Comune As String, ByVal Provincia As String) As String
        Return get_CodiceComune_(Comune, Provincia)
    End Function

    Public Function getComuni() As DettagliComune()
        ' Carica_CodiciFiscaliComuni runs on every call, not just the first, before ElencoComuni
        ' is returned.
        Carica_CodiciFiscaliComuni()
        Return ElencoComuni
    End Function

    Friend Function RestituisciCodicebyComune_(ByVal Comune As String, ByRef Provincia As String) As String
        Return CodFisc_module.RestituisciCodicebyComune_(Comune, Provincia)
    End Function

    Public Function CalcolaCodiceFiscale(ByVal Dati As DatiPersona) As String
        On Error Resume Next

        Dim Sesso As String

        ' Any value other than Maschio, including the default 0, maps to F.
        If Dati.Sesso = SessoType.Maschio Then
            Sesso = "M"
        Else
            Sesso = "F"
        End If

        ' Dati is a structure passed ByVal, so trimming and upper-casing change only the local
        ' copy. Length is checked after trimming, so "  a " becomes "A" and is rejected.
        Dati.Cognome = UCase(Trim(Dati.Cognome))
        If Len(Dati.Cognome) < 2 Then
            RaiseEvent Errors("Il cognome deve essere lungo almeno due caratteri!")
            Return Nothing
        End If

        Dati.Nome = UCase(Trim(Dati.Nome))
        If Len(Dati.Nome) < 2 Then
            RaiseEvent Errors("Il nome deve essere lungo almeno due caratteri!")
            Return Nothing
        End If

        ' Only the birthplace code is required; Comune and Provincia are not read here.
        Dati.LuogoNascita.Codice = UCase(Trim(Dati.LuogoNascita.Codice))
        If Dati.LuogoNascita.Codice = "" Then
            RaiseEvent Errors("Inserire il comune di nascita!")
            Return Nothing
        End If

        ' The date is checked last, so a bad surname is reported before a bad date.
        If VerificaDataNascita(Dati.DataNascita) = True Then
            Return CalcolaCodiceFiscale_(Dati.Cognome, Dati.Nome, Dati.DataNascita, Sesso, Dati.LuogoNascita.Codice)
        Else
            Return Nothing
        End If

    End Function

    Private Function VerificaDataNascita(ByVal DataNascita As Date) As Boolean
        On Error Resume Next

        ' Checks run in order and stop at the first failure, raising one Errors message. The year
        ' range is inclusive: 1890 and 2200 pass, 1889 fails.
        If Day(DataNascita) < 1 Or Day(DataNascita) > 31 Then
            RaiseEvent Errors("Giorno non valido!")
            Return False
        ElseIf Month(DataNascita) < 1 Or Month(DataNascita) > 12 Then
            RaiseEvent Errors("Mese non valido!")
            Return False
        ElseIf Year(DataNascita) < 1890 Or Year(DataNascita) > 2200 Then
            RaiseEvent Errors("Anno non valido!")
            Return False
        End If

        Return True
    End Function

    Public Function CalcolaDatiUtente(ByVal CodiceFiscale As String) As DatiPersona
        On Error Resume Next

        Dim Sesso As String = Nothing
        Dim DataNascita As Date
        Dim Comune As String = Nothing, Provincia As String = Nothing, CodiceBelfiore As String = Nothing

        ' Whatever values these locals hold afterwards are copied into the result; Cognome and
        ' Nome in the result are never set.
        RicavaDatiUtente_(CodiceFiscale, Sesso, DataNascita, Comune, Provincia, CodiceBelfiore)

        Dim DatiPersona As New DatiPersona

        ' Only "M" gives Maschio; Nothing, which the Sesso local starts as, gives Femmina.
        If Sesso = "M" Then
            DatiPersona.Sesso = SessoType.Maschio
        Else
            DatiPersona.Sesso = SessoType.Femmina
        End If
        DatiPersona.DataNascita = DataNascita
        DatiPersona.LuogoNascita.Comune = Comune
        DatiPersona.LuogoNascita.Provincia = Provincia
        DatiPersona.LuogoNascita.Codice = CodiceBelfiore

        Return DatiPersona
    End Function

    Public Function IntelliSenseComuni(ByVal ComuneParziale As String) As DettagliComune
        On Error Resume Next

        Return IntellisenseComuni_(ComuneParziale)

    End Function

    Public Sub ChiudiLayout()
        On Error Resume Next

        ' The reference is cleared after disposal, so a later VisualizzaLayout call's Dispose hits
        ' Nothing, an error that On Error Resume Next skips.
        MyCodFisc_form.Dispose()
        MyCodFisc_form = Nothing
        RaiseEvent ChiusuraLayout()
    End Sub

    Public Sub Event_SendLayoutClosing(Optional ByVal CheckControl As String = "")
        ' The event fires only for the exact string "CodiceFiscale"; the default empty argument
        ' never raises it.
        If CheckControl = "CodiceFiscale" Then
            RaiseEvent ChiusuraLayout()
        End If
    End Sub

    Public Function VerificaPartitaIVA(ByVal PartitaIVA As String) As Boolean
        ' Blank or whitespace-only input returns False without calling CheckPartitaIva; Trim turns
        ' Nothing into an empty string, so Nothing is rejected too.
        If Trim(PartitaIVA) = "" Then
            Return False
        Else
            Return CheckPartitaIva(PartitaIVA)
        End If
    End Function

    Public Sub VisualizzaLayout(Optional ByVal ShowCompany As Boolean = True, _
                                Optional ByVal AlternateCompany As String = "azienda.example", _
                                Optional ByVal TransparencyMax As Integer = 100, _
                                Optional ByVal ShowInTaskBar As Boolean = False)

        On Error Resume Next

        ' Any previous form is disposed before a new one is created, so this instance holds at
        ' most one form.
        MyCodFisc_form.Dispose()
        MyCodFisc_form = Nothing

        MyCodFisc_form = New CodFisc_form()
        MyCodFisc_form.[Class] = Me
        ' TransparencyMax is a percentage; Form.Opacity runs from 0.0 to 1.0.
        MyCodFisc_form.Opacity = TransparencyMax / 100
        MyCodFisc_form.Label_Dalvotec.Text = AlternateCompany
        MyCodFisc_form.Label_Dalvotec.Visible = ShowCompany
        MyCodFisc_form.ShowTaskBar(ShowInTaskBar)

        MyCodFisc_form.Show()
        MyCodFisc_form.[Class] = Me
    End Sub

End Class
