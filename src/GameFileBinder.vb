Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' Binder for reading scenario, save and PBEM turn files: a game file's graph holds only types of
''' this program (DataClass and the classes it keeps), so any other type named in a file is
''' refused with a SerializationException instead of being built.
''' </summary>
Public Class GameFileBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim own As [Assembly] = GetType(DataClass).Assembly
        If New AssemblyName(assemblyName).Name = own.GetName().Name Then
            Dim t As Type = own.GetType(typeName)
            If Not IsNothing(t) AndAlso Not t.IsGenericType Then Return t
        End If
        Throw New SerializationException("A game file cannot hold the type " & typeName & ", " & assemblyName & ".")
    End Function
End Class
