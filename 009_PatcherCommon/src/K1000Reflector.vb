Imports System.Reflection

Public Module K1000Reflector

    ''' <summary>
    ''' Loads the executable inside a throwaway AppDomain so that the reflection-only load is
    ''' released again when that domain is unloaded. The exe path goes in and the version comes out
    ''' through the named domain data slots. Any failure is logged and gives back an empty string.
    ''' </summary>
    <LoaderOptimization(LoaderOptimization.MultiDomainHost)>
    Public Function GetK1000VersionUsingTempAppDomain(exeName As String) As String

        Dim k1000Version As String = ""

        Try

            Dim tempDomain As AppDomain
            tempDomain = AppDomain.CreateDomain("TemporaryAppDomain")

            Try
                tempDomain.SetData("K1000Version", "unknown")
                tempDomain.SetData("K1000ExeName", exeName)
                ' The callback runs inside tempDomain and reads and writes that domain's data
                ' slots, not this domain's. Its result replaces the seeded "unknown".
                tempDomain.DoCallBack(New CrossAppDomainDelegate(AddressOf GetK1000VersionUsingTempAppDomainCallback))
                k1000Version = tempDomain.GetData("K1000Version").ToString()
            Finally
                ' Unload sits in the Finally block so the domain is freed even when the callback
                ' or GetData throws.
                AppDomain.Unload(tempDomain)
            End Try

        Catch ex As Exception
            modDirUtils.LogInFile(0, $"Exception in GetK1000VersionUsingTempAppDomain: {ex.ToString()}")
        End Try

        Return k1000Version

    End Function

    ''' <summary>
    ''' Reflection-only loads the path from "K1000ExeName". It takes the first type in the expected
    ''' namespace, reads its K1000_PRODUCT_VERSION field, and stores the result in "K1000Version".
    ''' Any exception inside the Try leaves that result as "".
    ''' </summary>
    Private Sub GetK1000VersionUsingTempAppDomainCallback()

        Dim k1000Version As String = ""

        Dim currentAppDomain As AppDomain
        currentAppDomain = AppDomain.CurrentDomain

        Try
            'SO - resolve handler is called when loader fails to resolve an assembly
            'this handler responds by returning null, resulting in the continuation of the exception bubble up to
            'this callback. Catch block is below.
            'note that this only applies to reflection only loads.
            AddHandler currentAppDomain.ReflectionOnlyAssemblyResolve, AddressOf MyReflectionOnlyLoadHandler

            Dim assem As Assembly = Assembly.ReflectionOnlyLoadFrom(Convert.ToString(currentAppDomain.GetData("K1000ExeName")))

            Dim assemblyTypes As IEnumerable(Of Type)
            Try
                assemblyTypes = assem.GetTypes()
            Catch typeLoadException As ReflectionTypeLoadException
                ' Types that failed to load show up as Nothing in this array, which is why the
                ' loop below checks for Nothing.
                assemblyTypes = typeLoadException.Types
            End Try

            Dim assemblyTypeList As New List(Of Type)
            For Each assemblyType As Type In assemblyTypes
                If Not assemblyType Is Nothing AndAlso assemblyType.Namespace = "Welnemex1000.DALNELIO.Common.Defs.VB" Then
                    assemblyTypeList.Add(assemblyType)
                    Exit For
                End If
            Next

            ' If no type matched, indexing the empty list throws, and the version stays "".
            k1000Version = GetFieldValueAsStringForFieldName(assemblyTypeList(0), "K1000_PRODUCT_VERSION")

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try

        currentAppDomain.SetData("K1000Version", k1000Version)

    End Sub

    ''' <summary>
    ''' Compares the public fields of the type by exact, case-sensitive name and returns "" when
    ''' none matches.
    ''' </summary>
    Public Function GetFieldValueAsStringForFieldName(ByVal type As Type, ByVal fieldName As String) As String
        Dim k1000FieldInfos() As FieldInfo = type.GetFields()

        For Each fieldInfo As FieldInfo In k1000FieldInfos
            If fieldInfo.Name = fieldName Then
                ' A type loaded for reflection only gives no field values, only constants.
                Return If(fieldInfo.IsLiteral, fieldInfo.GetRawConstantValue(), fieldInfo.GetValue(Nothing)).ToString()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Returning Nothing leaves dependencies unresolved, so GetTypes raises the
    ''' ReflectionTypeLoadException handled in the callback.
    ''' </summary>
    Public Function MyReflectionOnlyLoadHandler(ByVal source As Object, ByVal e As ResolveEventArgs) As Assembly
        Return Nothing
    End Function

End Module
