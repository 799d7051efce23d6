Imports VBLibrary

Namespace Mirrors
Class Mirror_COMSVCSLib
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
  ''' <summary>
  ''' StandardModule lets callers use these members without the class name, as with a Module. The
  ''' functions have no Return, so each yields Nothing. That is why BC42105 is silenced.
  ''' </summary>
  <Microsoft.VisualBasic.CompilerServices.StandardModule>
  <VB6Object("COMSVCSLib.IMTxAS")>
  Public Class IMTxAS
    <VB6Translate("VB6MtsMethods.GetObjectContext")>
    Function GetObjectContext(Optional name As String = "") As Object
    End Function
    ''' <summary>
    ''' Obsolete turns any use of this member into a compile-time warning that carries the message.
    ''' </summary>
    <Obsolete("The RecycleSurrogate method isn't supported")>
    <VB6Translate("VB6MtsMethods.RecycleSurrogate")>
    Sub RecycleSurrogate(lReasonCode As Int32)
    End Sub
    <Obsolete("The SafeRef method isn't supported. This replacement method simply returns its argument.")>
    <VB6Translate("VB6MtsMethods.SafeRef")>
    Function SafeRef(vRefIn As Object) As Object
    End Function
  End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
End Class

End Namespace
