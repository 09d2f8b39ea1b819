''' <summary>
''' Fiscal-code and partita IVA logic over a comuni table read from the embedded resource
''' Comuni.txt. Every lookup reloads the table into ElencoComuni and returns the first matching
''' entry. That entry supplies the four-character place code that CalcolaCodiceFiscale_ appends and
''' RicavaDatiUtente_ decodes. The code is built from three surname letters, three name letters, the
''' year, a month letter, the day (plus 40 for women) and the place code, followed by a check letter
''' computed over those 15 characters.
''' </summary>
Module CodFisc_module

    Friend ElencoComuni As CodiceFiscale.DettagliComune()
    Private Const Mesi As String = "ABCDEHLMPRST"

    '----------  comuni  ----------
    Friend Sub Carica_CodiciFiscaliComuni()
        Dim Elenco As New List(Of CodiceFiscale.DettagliComune)

        ' Each line is read as Comune;Provincia;CAP;Codice, and a line with fewer than four fields
        ' throws IndexOutOfRangeException.
        Using Lettore As New IO.StreamReader(GetType(CodiceFiscale).Assembly.GetManifestResourceStream("Comuni.txt"))
            Do While Lettore.Peek() >= 0
                Dim Campi() As String = Split(Lettore.ReadLine(), ";")
                Elenco.Add(New CodiceFiscale.DettagliComune With {.Comune = Campi(0), .Provincia = Campi(1), .CAP = Campi(2), .Codice = Campi(3)})
            Loop
        End Using

        ElencoComuni = Elenco.ToArray()
    End Sub

    Private Function CercaComune_(ByVal Condizione As Func(Of CodiceFiscale.DettagliComune, Boolean)) As CodiceFiscale.DettagliComune
        ' The whole resource is read again on every search, and ElencoComuni is replaced each
        ' time.
        Carica_CodiciFiscaliComuni()
        ' The tests read Codice from a failed search and get Nothing, so a miss yields an empty
        ' entry rather than an exception.
        Return ElencoComuni.FirstOrDefault(Condizione)
    End Function

    Friend Function get_CodiceComune_(ByVal Comune As String, ByVal Provincia As String) As String
        ' Both inputs are trimmed and upper-cased before comparison, so "Roma " with "rm" finds
        ' H501.
        Return CercaComune_(Function(Dettagli) Dettagli.Comune = UCase(Trim(Comune)) And Dettagli.Provincia = UCase(Trim(Provincia))).Codice
    End Function

    Friend Function RestituisciCodicebyComune_(ByVal Comune As String, ByRef Provincia As String) As String
        ' This matches on the name alone, so with duplicate names the first row wins, and its
        ' province is handed back through Provincia.
        With CercaComune_(Function(Dettagli) Dettagli.Comune = UCase(Trim(Comune)))
            Provincia = .Provincia
            Return .Codice
        End With
    End Function

    Friend Function IntellisenseComuni_(ByVal ComuneParziale As String) As CodiceFiscale.DettagliComune
        ' Prefix match: "mil" compares the first three letters of each name to "MIL", which gives
        ' MILANO. An empty prefix matches the first row.
        Return CercaComune_(Function(Dettagli) Left(Dettagli.Comune, Len(ComuneParziale)) = UCase(ComuneParziale))
    End Function

    '----------  codice fiscale  ----------
    Friend Function CalcolaCodiceFiscale_(ByVal Cognome As String, ByVal Nome As String, ByVal DataNascita As Date, ByVal Sesso As String, ByVal CodiceComune As String) As String
        ' A woman born on the 15th gets day 55.
        Dim Giorno As Integer = Day(DataNascita) + If(Sesso = "F", 40, 0)
        ' The year is kept to two digits, and the month is a letter from Mesi: March takes the
        ' third letter, C.
        Dim Codice As String = Lettere_(Cognome, False) & Lettere_(Nome, True) & Format(DataNascita, "yy") & _
                               Mid(Mesi, Month(DataNascita), 1) & Format(Giorno, "00") & CodiceComune

        Return Codice & CarattereControllo_(Codice)
    End Function

    Private Function Lettere_(ByVal Testo As String, ByVal Nome As Boolean) As String
        Dim Consonanti As String = "", Vocali As String = ""

        ' Letters are split into consonants and vowels in their original order, and every other
        ' character is dropped.
        For Each Carattere As Char In Testo
            If InStr("AEIOU", Carattere) > 0 Then
                Vocali &= Carattere
            ElseIf Carattere Like "[A-Z]" Then
                Consonanti &= Carattere
            End If
        Next

        ' A name with four or more consonants takes the 1st, 3rd and 4th.
        If Nome And Len(Consonanti) > 3 Then Return Left(Consonanti, 1) & Mid(Consonanti, 3, 2)
        ' Consonants come first, then vowels, padded with X: FO gives FOX and ROSSI gives RSS.
        Return Left(Consonanti & Vocali & "XXX", 3)
    End Function

    Private Function CarattereControllo_(ByVal Codice As String) As String
        ' These are the values added for characters in odd positions, indexed by the character's
        ' value from 0 to 25.
        Dim Dispari() As Integer = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
        Dim Somma As Integer = 0

        ' A digit counts as the letter in its place: 0 as A, 1 as B, and so on.
        For i As Integer = 1 To 15
            Dim Carattere As String = Mid(Codice, i, 1)
            Dim Valore As Integer = If(IsNumeric(Carattere), Val(Carattere), Asc(Carattere) - 65)
            ' Positions count from 1, so the 1st, 3rd and so on up to the 15th go through Dispari,
            ' and the even ones add their plain value.
            Somma += If(i Mod 2 = 1, Dispari(Valore), Valore)
        Next

        ' Mod binds before the addition, so the sum modulo 26 picks a letter counting from A. For
        ' example, a sum of 28 gives C.
        Return Chr(65 + Somma Mod 26)
    End Function

    Friend Sub RicavaDatiUtente_(ByVal CodiceFiscale As String, ByRef Sesso As String, ByRef DataNascita As Date, ByRef Comune As String, ByRef Provincia As String, ByRef CodiceBelfiore As String)
        Dim Giorno As Integer = Val(Mid(CodiceFiscale, 10, 2))
        ' Years are read as 20yy and moved back a century when that lies after the current year,
        ' so 80 becomes 1980.
        Dim Anno As Integer = 2000 + Val(Mid(CodiceFiscale, 7, 2))

        If Anno > Year(Today) Then Anno -= 100
        Sesso = If(Giorno > 40, "F", "M")
        ' The month letter's 1-based place in Mesi is the month, so A gives 1. Giorno Mod 40
        ' removes the 40 added for women, so 55 gives 15.
        DataNascita = DateSerial(Anno, InStr(Mesi, Mid(CodiceFiscale, 9, 1)), Giorno Mod 40)
        CodiceBelfiore = Mid(CodiceFiscale, 12, 4)

        ' The place is found by characters 12 to 15, and an unknown code leaves Comune and
        ' Provincia empty.
        With CercaComune_(Function(Dettagli) Dettagli.Codice = Mid(CodiceFiscale, 12, 4))
            Comune = .Comune
            Provincia = .Provincia
        End With
    End Sub

    '----------  partita IVA  ----------
    Friend Function CheckPartitaIva(ByVal PartitaIVA As String) As Boolean
        ' Only exactly eleven digits pass this pattern, so a space or any other length returns
        ' False at once.
        If Not PartitaIVA Like "###########" Then Return False

        Dim Somma As Integer = 0
        For i As Integer = 1 To 11
            Dim Cifra As Integer = Val(Mid(PartitaIVA, i, 1))
            ' A digit in an even position is doubled, and 9 is taken off when the result is above
            ' 9: 7 gives 14, then 5.
            If i Mod 2 = 0 Then Cifra = If(Cifra * 2 > 9, Cifra * 2 - 9, Cifra * 2)
            Somma += Cifra
        Next

        ' The number is valid only when the total is a multiple of ten: 01234567897 sums to 50,
        ' and ending in 8 instead gives 51.
        Return Somma Mod 10 = 0
    End Function

End Module
