' Finds the VB6-style parent of a control and keeps the .NET types that correspond to VB6
' container objects. Windows Forms controls use Control.Parent, with tab pages that have no parent
' resolved through the SSTab helper. Other objects are searched for a PowerPacks base type whose
' Parent property is read by reflection. The Default type fields stay Nothing until
' SetDefaultObjectTypes runs.
Imports System.Reflection
Imports System.Windows.Forms
Imports VBLibrary

Friend Module ExternalObjectsHelpers
  Public ReadOnly LibraryAssembly As Assembly = Types.VB6Utils.Assembly
  Public ReadOnly LibraryNamespace As String = Types.VB6Utils.Namespace

#Region "Propriedades VB6"

  Public Function GetControlParentProperty(ByVal control As Object) As Object
    Dim ctrl As Control = TryCast(control, Control)
    If ctrl IsNot Nothing Then Return GetControlParentProperty(ctrl)

    ' The search starts at the base type, so the object's own type is never checked; it climbs
    ' until a type in either PowerPacks namespace is found.
    Dim basePowerPacksType As Type = control.GetType().BaseType()
    While (basePowerPacksType IsNot Nothing AndAlso _
           basePowerPacksType.Namespace <> "Microsoft.VisualBasic.PowerPacks" AndAlso _
           basePowerPacksType.Namespace <> "Microsoft.VisualBasic.PowerPacks2")

      basePowerPacksType = basePowerPacksType.BaseType()
    End While
    ' No PowerPacks ancestor means no parent can be read, so Nothing is returned.
    If basePowerPacksType Is Nothing Then Return Nothing

    Try
      Dim propInfoParent As PropertyInfo = basePowerPacksType.GetProperty("Parent")
      If propInfoParent Is Nothing Then Return Nothing
      Return propInfoParent.GetValue(control, Nothing)

    Catch ex As Exception
      ' Any reflection failure is reported as no parent rather than being thrown.
      Return Nothing
    End Try
  End Function

  Public Function GetControlParentProperty(ByVal ctrl As Control) As Object
    Dim parent As Object = ctrl.Parent

    ' A TabPage with no Parent is asked of VB6SSTab instead of returning Nothing.
    If parent Is Nothing AndAlso TypeOf ctrl Is TabPage Then
      Return VB6SSTab.GetTabPageParent(CType(ctrl, TabPage))
    End If

    Return parent
  End Function
#End Region

  Public DefaultControlType As Type
  Public DefaultDataEnvironmentType As Type
  Public DefaultFormType As Type
  Public DefaultMdiFormType As Type
  Public DefaultPropertyPageType As Type
  Public DefaultUserControlType As Type
  Public DefaultUserDocumentType As Type

  Public Sub SetDefaultObjectTypes()
    DefaultFormType = ConvertTypeNameToNetType("VB.Form", Nothing, False)
    DefaultMdiFormType = ConvertTypeNameToNetType("VB.MDIForm", Nothing, False)
    DefaultUserControlType = ConvertTypeNameToNetType("VB.UserControl", Nothing, False)
    DefaultPropertyPageType = ConvertTypeNameToNetType("VB.PropertyPage", Nothing, False)
    DefaultUserDocumentType = ConvertTypeNameToNetType("VB.UserDocument", Nothing, False)
    DefaultDataEnvironmentType = ConvertTypeNameToNetType("DERuntimeObjects.DataEnvironment", Nothing, False)

    ' The control type is taken as the fourth ancestor of the resolved form type; if the form type
    ' cannot be resolved, DefaultControlType stays unchanged.
    If DefaultFormType IsNot Nothing Then _
      DefaultControlType = DefaultFormType.BaseType.BaseType.BaseType.BaseType
  End Sub
End Module
