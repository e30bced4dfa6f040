' User record that the admin login keeps in session. Its Nivel is a sum of power-of-two flags,
' which ADMFactory.NivelPermitido tests one at a time.
Imports System.Runtime.Serialization

Namespace DB
<Serializable, DataContract()>
Public Class Usuario
    <DataMember()> Public Property Id As Integer
    <DataMember()> Public Property Nome As String
    <DataMember()> Public Property Email As String
    <DataMember()> Public Property Senha As String
    <DataMember()> Public Property Status As Boolean
    <DataMember()> Public Property Nivel As Integer
    <DataMember()> Public Property DHC As String

End Class
End Namespace
