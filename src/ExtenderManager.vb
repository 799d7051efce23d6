' Discovers extensions by scanning the DLLs in the executable's folder and keeps them in one
' shared list sorted by priority, built lazily the first time the list is read. Only assemblies
' whose support-library attribute is marked design-time-only are inspected, and each of their
' types goes through ParseType. ParseType checks and creates the extension, then connects it, and
' appends any failure to a shared message text. Notify passes an operation to each enabled
' extension in priority order and reports whether it was cancelled.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports VBLibrary

Public Class ExtenderManager
  Private Shared s_errorMessages As String
  Private Shared s_installedExtenders As List(Of ExtenderData)

  Private Shared Sub AddMessage(ByVal format As String, ByVal ParamArray args() As Object)
    ' Concatenating onto Nothing yields the new text, so the first message needs no prior
    ' initialization; each message ends with CRLF.
    s_errorMessages &= FormatString(format, args) & vbCrLf
  End Sub

  Public Shared Sub Initialize()
    ' The scan runs only once; later calls return immediately.
    If s_installedExtenders IsNot Nothing Then Return

    Dim executableFolder As String = Path.GetDirectoryName(Application.ExecutablePath)

    ' Instalar extensões ativas.
    s_installedExtenders = New List(Of ExtenderData)

    ' The list already exists at this point, so ParseType's reads of InstalledExtenders see it and
    ' do not re-enter Initialize.
    Dim dllPaths As String() = GetDllList(executableFolder, SearchOption.TopDirectoryOnly, Nothing)

    For Each dllPath As String In dllPaths
      Dim loadedAssembly As Assembly = AssemblyLoader.LoadFile(dllPath, False, False)

      If loadedAssembly IsNot Nothing Then
        Dim libraryAttribute As VB6SupportLibraryAttribute = GetCustomAttribute(Of VB6SupportLibraryAttribute)(loadedAssembly)

        ' Assemblies without the attribute, or not marked design-time-only, contribute no
        ' extensions.
        If libraryAttribute IsNot Nothing AndAlso libraryAttribute.DesignTimeOnly Then
          For Each assemblyType As Type In GetAssemblyTypes(loadedAssembly, False)
            ParseType(assemblyType)
          Next
        End If

      End If
    Next

    ' Classificar extensões da mais prioritária para a menos prioritária.
    InstalledExtenders.Sort()
  End Sub

  Friend Shared Function Notify(ByVal info As OperationInfo) As Boolean
    ' All enabled extensions receive the same info object, even after an earlier one has set
    ' Cancel, so the result reflects Cancel after the last one has run.
    For Each data As ExtenderData In InstalledExtenders
      If data.Enabled Then
        data.Extender.Notify(data, info)
      End If
    Next

    ' Se alguma extensão cancelar o evento, interromper a ação atual da conversão.
    Return Not info.Cancel
  End Function

  ''' <summary>
  ''' Wraps the arguments in a new OperationInfo; any argument not supplied stays Nothing.
  ''' </summary>
  Friend Shared Function Notify(ByVal type As OperationType, _
                                Optional ByVal solution As VBSolution = Nothing, _
                                Optional ByVal project As VBProject = Nothing, _
                                Optional ByVal projectItem As VBProjectItem = Nothing, _
                                Optional ByVal symbol As VBSymbol = Nothing, _
                                Optional ByVal statement As VBStatement = Nothing, _
                                Optional ByVal code As String = Nothing) As Boolean

    Return Notify(New OperationInfo(type, solution, project, projectItem, symbol, statement, code))
  End Function

  Friend Shared Sub ParseType(ByVal type As Type)
    Dim extenderAttribute As VBMigrationExtenderAttribute = GetCustomAttribute(Of VBMigrationExtenderAttribute)(type)

    If extenderAttribute IsNot Nothing Then
      Dim name As String = extenderAttribute.Name

      ' The first extension loaded under a name wins; later ones with the same name are dropped
      ' without a message.
      For Each existing As ExtenderData In InstalledExtenders
        If EqualStrings(existing.Name, name) Then
          ' Extensões com nome repetido não devem ser carregadas.
          Return
        End If
      Next

      If Not Types.IVBMigrationExtender.IsAssignableFrom(type) Then
        AddMessage("Não foi possível carregar a extensão §0: tipo §1 não implementa a interface §2.", name, type.FullName, Types.IVBMigrationExtender.Name)
        Return
      End If

      Dim extender As IVBMigrationExtender

      Try
        extender = CType(Activator.CreateInstance(type), IVBMigrationExtender)
      Catch ex As Exception
        AddMessage("Não foi possível criar ina instância da extensão §0: construtor do tipo §1 disparou §2.", name, type.FullName, ex.GetType().Name)
        Return
      End Try

      ' The entry is added and the list re-sorted before Connect, so the extension receives its
      ' own data object; if Connect throws, only a message is recorded and the extension stays
      ' installed.
      Dim data As New ExtenderData(extender, extenderAttribute.Name, extenderAttribute.Description, extenderAttribute.Priority, extenderAttribute.Enabled)
      InstalledExtenders.Add(data)
      InstalledExtenders.Sort()

      ' Inicializar o módulo.
      Try
        extender.Connect(data)
      Catch ex As Exception
        AddMessage("Erro ao inicializar a extensão §0.", name)
      End Try
    End If
  End Sub

  Public Shared ReadOnly Property ErrorMessages As String
    Get
      Return s_errorMessages
    End Get
  End Property

  Public Shared ReadOnly Property InstalledExtenders As List(Of ExtenderData)
    Get
      ' The first read triggers the full scan.
      If s_installedExtenders Is Nothing Then
        Initialize()
      End If

      Return s_installedExtenders
    End Get
  End Property
End Class
