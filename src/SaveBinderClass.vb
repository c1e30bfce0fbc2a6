Imports System.Runtime.Serialization

''' <summary>
''' Binds the types a save or scenario file names. The game writes only its own types into these
''' files, so a type from any other assembly is refused with the SerializationException that a
''' damaged file gives.
''' </summary>
Public Class SaveBinderClass
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        Dim tempType As Type

        tempType = GetType(DataClass).Assembly.GetType(typeName)
        If IsNothing(tempType) Then Throw New SerializationException("A game file may not hold type " & typeName & ", " & assemblyName)
        Return tempType
    End Function
End Class
