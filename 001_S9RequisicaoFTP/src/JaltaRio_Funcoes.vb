' The maker's library JaltaRio_Funcoes, with the members that this library uses.
Namespace Global.JaltaRio_Funcoes

    ' Gives an enum member a code, a description and a name.
    <AttributeUsage(AttributeTargets.Field)>
    Public NotInheritable Class EnumeradorAttribute
        Inherits Attribute

        Public ReadOnly Property Nome As String

        Public Sub New(ByVal Codigo As Integer, ByVal Descricao As String, ByVal Nome As String)
            Me.Nome = Nome
        End Sub

    End Class

    Public Module Funcoes_Enumerador

        ' The name, the third argument, of the member's Enumerador.
        Public Function Ler_Nome(ByVal Membro As [Enum]) As String
            Dim Campo As Reflection.FieldInfo = Membro.GetType().GetField(Membro.ToString())
            Return CType(Attribute.GetCustomAttribute(Campo, GetType(EnumeradorAttribute)), EnumeradorAttribute).Nome
        End Function

    End Module

End Namespace
