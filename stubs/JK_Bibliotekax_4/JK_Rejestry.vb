' Stand-in for the author's library JK_Bibliotekax_4, which is not to be had: the program's values
' in the registry, and its registered extra parameters.
Public Module JK_Rejestry
    ''' <summary>Stores a value under HKCU\Software\(the calling program's assembly name).</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Sub Rejestr_Zapisz(Nazwa As String, Wartosc As Object, Dla_Wszystkich As Boolean)
        Using Klucz = Klucz_Programu(Dla_Wszystkich, Reflection.Assembly.GetCallingAssembly())
            Klucz.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

    ''' <summary>The stored value; when none is stored, the default registered in MyApp_Par_Dodatkowe.</summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Function Rejestr_Odczytaj(Nazwa As String, Dla_Wszystkich As Boolean) As Object
        Using Klucz = Klucz_Programu(Dla_Wszystkich, Reflection.Assembly.GetCallingAssembly())
            Dim Wartosc = Klucz.GetValue(Nazwa)
            If Wartosc IsNot Nothing Then Return Wartosc
        End Using
        Dim Parametr = MyApp_Par_Dodatkowe.Find(Function(P) P.Nazwa = Nazwa)
        Return If(Parametr Is Nothing, "", Parametr.Domyslna)
    End Function

    Private Function Klucz_Programu(Dla_Wszystkich As Boolean, Program As Reflection.Assembly) As Microsoft.Win32.RegistryKey
        Return If(Dla_Wszystkich, Microsoft.Win32.Registry.LocalMachine, Microsoft.Win32.Registry.CurrentUser).CreateSubKey("Software\" & Program.GetName().Name)
    End Function
End Module

Public Module JK_Struktury
    Public MyApp_Par_Dodatkowe As New JK_Parametry
End Module

Public Class JK_Parametr
    Public Nazwa As String
    Public Domyslna As String
    Public Opis As String
    Public Wartosci As String()
End Class

Public Class JK_Parametry
    Inherits List(Of JK_Parametr)

    ''' <summary>Registers a parameter; a name registered again replaces the earlier entry.</summary>
    Public Sub AddNew(Nazwa As String, Domyslna As String, Opis As String, Wartosci As String())
        RemoveAll(Function(P) P.Nazwa = Nazwa)
        Add(New JK_Parametr With {.Nazwa = Nazwa, .Domyslna = Domyslna, .Opis = Opis, .Wartosci = Wartosci})
    End Sub
End Class
