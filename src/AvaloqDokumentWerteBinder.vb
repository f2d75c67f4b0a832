' Lets Form1.DeSerializeObject read back only the types that an AvaloqDokumentWerte is written with (its DataTable adds a Version).
Public Class AvaloqDokumentWerteBinder
    Inherits Runtime.Serialization.SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        For Each typ As Type In {GetType(AvaloqDokumentWerte), GetType(AvaloqDokumentWert), GetType(ArrayList), GetType(DataTable), GetType(Version)}
            If typ.FullName = typeName AndAlso typ.Assembly.FullName = assemblyName Then Return typ
        Next
        Throw New Runtime.Serialization.SerializationException(typeName & " wird nicht gelesen.")
    End Function
End Class
