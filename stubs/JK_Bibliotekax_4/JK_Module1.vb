' Stand-in for the author's library JK_Bibliotekax_4, which is not to be had: the program's common
' flags, its connection set-up and the licence state. There is no licence server here: the check
' always refuses, so the program runs as DEMO.
Public Module JK_Module1
    Public _Wspolpraca_Z_Optima As Boolean
    Public _Wspolpraca_Z_Subiekt As Boolean
    Public _Czy_Jest_SQL As Boolean
    Public _Sprawdzac_Wersje As Boolean
    Public _Bledy_Do_Komunikatu As Boolean = True
    Public _Bledy_Do_Logu As Boolean
    Public _Bledy_Do_Statusu As Boolean

    ''' <summary>
    ''' With no SQL or ERP cooperation there is nothing to connect, so only the licence is checked.
    ''' The form's Tag is True when the program may run: licensed, or as DEMO when Demo_Dozwolone.
    ''' </summary>
    Public Sub Ustal_Connection(Forma As Form, Bazy As String, Demo_Dozwolone As Boolean)
        Forma.Tag = Licencja_Sprawdz() OrElse Demo_Dozwolone
    End Sub
End Module

Public Module Module_JK_Licencja
    Public _Czy_Wersja_Demo As Boolean = True
    Public _Licencja_Wersja As String = "DEMO"
    Public Licencja_NIP As String = ""

    ''' <summary>No licence server can be reached here: the check is refused and DEMO stays.</summary>
    Public Function Licencja_Sprawdz() As Boolean
        _Czy_Wersja_Demo = True
        _Licencja_Wersja = "DEMO"
        Licencja_NIP = ""
        Return False
    End Function
End Module
