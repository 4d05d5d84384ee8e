' The maker's library S9_Ambiente, with the members that this library uses.
Namespace Global.S9_Ambiente

    Public Module S9_Arquivos

        ' Creates the folder together with any missing parent folders.
        Public Sub Criar_Pasta(ByVal Pasta As String)
            IO.Directory.CreateDirectory(Pasta)
        End Sub

    End Module

    Public NotInheritable Class Ambiente

        Public NotInheritable Class Sistema

            ' The running program's start folder, without a trailing separator.
            Public Shared ReadOnly Property StartUpPath As String
                Get
                    Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
                End Get
            End Property

        End Class

    End Class

End Namespace
