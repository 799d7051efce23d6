Imports System.Runtime.InteropServices
Imports VBLibrary

Namespace Mirrors
''' <summary>
''' Every member in these classes is a placeholder. Getters return 0, False or Nothing, and setters
''' discard the value. VB6Object names the stdole type, and VB6Translate names the .NET type or
''' member it becomes.
''' </summary>
Public Class Mirror_stdole
  ''' <summary>
  ''' Font, IFont and IFontDisp inherit StdFont, so they expose its properties, and all three
  ''' translate to Font.
  ''' </summary>
  <VB6Object("stdole.Font"), VB6Translate("Font")>
  Class Font
    Inherits StdFont
  End Class

  <VB6Object("stdole.IFont"), VB6Translate("Font")>
  Public Class IFont
    Inherits StdFont

    Sub AddRefHFont(hFont As Integer)
    End Sub

    Sub Clone(font As Object)
    End Sub

    Sub IsEqual(otherFont As Object)
    End Sub

    Sub ReleaseHFont(hFont As Integer)
    End Sub

    Sub SetRatio(cyLogical As Integer, cyHimetric As Integer)
    End Sub

    ''' <summary>
    ''' This member's own VB6Translate overrides its name, so hFont maps to ToHfont.
    ''' </summary>
    <VB6Translate("ToHfont")>
    ReadOnly Property hFont As Integer
      Get
        Return 0
      End Get
    End Property
  End Class

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
  <VB6Object("stdole.IFontDisp"), VB6Translate("Font")>
  Public Class IFontDisp
    Inherits StdFont
  End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

  ''' <summary>
  ''' IPicture does not inherit StdPicture. Its Height and Width are Single, not Integer, and its
  ''' Attributes and hPal can be set.
  ''' </summary>
  <VB6Object("stdole.IPicture"), VB6Translate("Image")>
  Public Class IPicture
    Property Attributes As Integer
      Get
        Return 0
      End Get
      Set(value As Integer)
      End Set
    End Property
    ReadOnly Property CurDC As Integer
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property Handle As Integer
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property Height As Single
      Get
        Return 0.0F
      End Get
    End Property
    Property hPal As Integer
      Get
        Return 0
      End Get
      Set(value As Integer)
      End Set
    End Property
    Property KeepOriginalFormat As Boolean
      Get
        Return False
      End Get
      Set(value As Boolean)
      End Set
    End Property
    Sub PictureChanged()
    End Sub
    Sub Render(hdc As Integer, x As Integer, y As Integer, cx As Integer, cy As Integer, xSrc As Integer, ySrc As Integer, cxSrc As Integer, cySrc As Integer, prcWBounds As Object)
    End Sub
    Sub SaveAsFile(pstm As Object, fSaveMemCopy As Boolean, pcbSize As Integer)
    End Sub
    Sub SelectPicture(hdcIn As Integer, phdcOut As Integer, phbmpOut As Integer)
    End Sub
    Sub SetHdc(hdc As Integer)
    End Sub
    ReadOnly Property [Type] As Short
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property Width As Single
      Get
        Return 0.0F
      End Get
    End Property
  End Class

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
  <VB6Object("stdole.IPictureDisp"), VB6Translate("Image")>
  Class IPictureDisp
    Inherits StdPicture
  End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

  ''' <summary>
  ''' These OLE_ classes have no members. Each maps to a built-in type: Boolean, Color or Integer.
  ''' </summary>
  <VB6Object("stdole.OLE_CANCELBOOL"), VB6Translate("Boolean")>
  Class OLE_CANCELBOOL
  End Class

  <VB6Object("stdole.OLE_COLOR"), VB6Translate("System.Drawing.Color")>
  Class OLE_COLOR
  End Class

  <VB6Object("stdole.OLE_HANDLE"), VB6Translate("Integer")>
  Class OLE_HANDLE
  End Class

  <VB6Object("stdole.OLE_OPTEXCLUSIVE"), VB6Translate("Boolean")>
  Class OLE_OPTEXCLUSIVE
  End Class

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
  <VB6Object("stdole.Picture"), VB6Translate("Image")>
  Class Picture
    Inherits StdPicture
  End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

  ''' <summary>
  ''' Charset maps to GdiCharset and Strikethrough maps to Strikeout, because the target member
  ''' names differ. The other properties keep their names.
  ''' </summary>
  <VB6Object("stdole.StdFont"), VB6Translate("Font")>
  Public Class StdFont
    ''' <summary>
    ''' The event is declared, but nothing in this class raises it.
    ''' </summary>
    Public Event FontChanged(PropertyName As String)

    Property Bold As Boolean
      Get
        Return False
      End Get
      Set(value As Boolean)
      End Set
    End Property
    ' ReSharper disable once InconsistentNaming
    <VB6Translate("GdiCharset")>
    Property Charset As Integer
      Get
        Return 0
      End Get
      Set(value As Integer)
      End Set
    End Property
    Property Italic As Boolean
      Get
        Return False
      End Get
      Set(value As Boolean)
      End Set
    End Property
    ''' <summary>
    ''' DispId(0) makes Name the default member for COM late binding. Handle in StdPicture is the
    ''' default member in the same way.
    ''' </summary>
    <DispId(0)>
    Property Name As String
      Get
        Return Nothing
      End Get
      Set(value As String)
      End Set
    End Property
    ''' <summary>
    ''' Size is Decimal, so fractional point sizes pass through without floating-point rounding.
    ''' </summary>
    Property Size As Decimal
      Get
        Return 0D
      End Get
      Set(value As Decimal)
      End Set
    End Property
    <VB6Translate("Strikeout")>
    Property Strikethrough As Boolean
      Get
        Return False
      End Get
      Set(value As Boolean)
      End Set
    End Property
    Property Underline As Boolean
      Get
        Return False
      End Get
      Set(value As Boolean)
      End Set
    End Property
    Property Weight As Integer
      Get
        Return 0
      End Get
      Set(value As Integer)
      End Set
    End Property
  End Class

  <VB6Object("stdole.StdPicture"), VB6Translate("Image")>
  Public Class StdPicture
    <DispId(0)>
    ReadOnly Property Handle As Integer
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property Height As Integer
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property hPal As Integer
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property [Type] As Short
      Get
        Return 0
      End Get
    End Property
    ReadOnly Property Width As Integer
      Get
        Return 0
      End Get
    End Property
    Sub Render(hdc As Integer, x As Integer, y As Integer, cx As Integer, cy As Integer, xSrc As Integer, ySrc As Integer, cxSrc As Integer, cySrc As Integer, prcWBounds As Object)
    End Sub
  End Class

  ''' <summary>
  ''' Next and Type are bracketed because they are Visual Basic keywords.
  ''' </summary>
  <VB6Object("stdole.IEnumVARIANT"), VB6Translate("IEnumerator")>
  Public Class IEnumVARIANT
    Sub Clone(ppenum As Object)
    End Sub
    Sub [Next](celt As Object, rgvar As Object, pceltFetched As Object)
    End Sub
    Sub Reset()
    End Sub
    Sub Skip(celt As Object)
    End Sub
  End Class
End Class
End Namespace
