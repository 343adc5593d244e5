' Saves two countries through the DAL and prints the list read back. The connection string comes
' from PackGestConnection in App.config.
Imports Classes
Imports DAL

Module Program
    Sub Main()
        Dim paises = dalPaises.GetInstance()
        For Each codigo In {"PT", "ES"}
            paises.Eliminar(codigo)
        Next
        paises.Inserir(New clsPaises With {.Pais = "PT", .Nome = "Portugal", .UE = True})
        paises.Inserir(New clsPaises With {.Pais = "ES", .Nome = "Espanha", .UE = True})
        For Each pais In paises.Lista()
            Console.WriteLine($"{pais.Pais} {pais.Nome}")
        Next
    End Sub
End Module
