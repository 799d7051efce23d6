Option Strict On

Imports System.Diagnostics
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' One cached type library entry, stored in index.xml through XmlSerializer via its public
''' read/write properties.
''' </summary>
<DebuggerDisplay("{Name}")> _
Public Class TypeLibInfo
    Private _AlternateName As String
    Private _InteropFileName As String
    Private _IsNativeNetAssembly As Boolean
    Private _IsPIA As Boolean
    Private _Name As String
    ''' <summary>
    ''' Only TlbImpCommand defaults to an empty string; the other strings start as Nothing.
    ''' </summary>
    Private _TlbImpCommand As String = String.Empty
    Private _TypeLibraryNamespace As String
    Private _Version As String
    Private _guid As String
    Private _typeLibFileName As String
    Private _typeLibNumber As String

    ''' <summary>
    ''' Compares creation times, not last-write times. Any exception, including a missing file name,
    ''' yields False.
    ''' </summary>
    Public Function AssemblyIsUpToDate() As Boolean
        ' Tells whether the output assembly of this library already exists
        ' and is more recent than the TLB file on disk. 
        Try
            Dim targetFileName As String = GetInteropFileName()
            Return File.Exists(TypeLibFileName) AndAlso File.Exists(targetFileName) AndAlso _
                File.GetCreationTime(TypeLibFileName) < File.GetCreationTime(targetFileName)
        Catch
            Return False
        End Try
    End Function

    Public Function GetFolderName() As String
        ' Get the folder (within the interop cache) where the interop assembly 
        ' for the library is (or will be) stored. 
        Return GetFolderName(TypeLibFileName, Version, Guid)
    End Function

    Public Shared Function GetFolderName(ByVal typeLibFileName As String, ByVal version As String, ByVal guid As String) As String
        ' We use the following template: <full path to cache>\<lib name>_<version>_<guid>
        Dim baseName As String = Path.GetFileNameWithoutExtension(typeLibFileName)
        ' For example, typeLibFileName "C:\LIB\MSCOMCTL.OCX", version "2.0" and guid "{G}" give
        ' "<cache>\MSCOMCTL_2.0_{G}". The GUID is upper-cased as the Guid property stores it, so the
        ' folder CreateInteropAssembly makes is the one a cached entry names.
        Dim folderName As String = String.Format("{0}_{1}_{2}", baseName, version, guid.ToUpper)
        Return ParseHelpers.CombinePath(TypeLibIndex.CachePath, folderName)
    End Function

    Public Function GetInteropFileName() As String
        ' Get the file name (within the interop cache) where the interop assembly 
        ' for the library is (or will be) stored. 
        Return ParseHelpers.CombinePath(GetFolderName(), InteropFileName)
    End Function

    Public Property AlternateName() As String
        Get
            Return Me._AlternateName
        End Get
        Set(ByVal value As String)
            Me._AlternateName = value
        End Set
    End Property

    Public Property Guid() As String
        Get
            Return Me._guid
        End Get
        Set(ByVal value As String)
            ' Stored uppercase, so folder names built from it are consistent. Setting Nothing
            ' throws.
            Me._guid = value.ToUpper
        End Set
    End Property

    Public Property InteropFileName() As String
        Get
            Return Me._InteropFileName
        End Get
        Set(ByVal value As String)
            Me._InteropFileName = value
        End Set
    End Property

    Public Property IsNativeNetAssembly() As Boolean
        Get
            Return Me._IsNativeNetAssembly
        End Get
        Set(ByVal value As Boolean)
            Me._IsNativeNetAssembly = value
        End Set
    End Property

    Public Property IsPIA() As Boolean
        Get
            Return Me._IsPIA
        End Get
        Set(ByVal value As Boolean)
            Me._IsPIA = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    Public Property TlbImpCommand() As String
        Get
            Return Me._TlbImpCommand
        End Get
        Set(ByVal value As String)
            Me._TlbImpCommand = value
        End Set
    End Property

    Public Property TypeLibFileName() As String
        Get
            Return _typeLibFileName
        End Get
        Set(ByVal value As String)
            ' Stored as given, so the file and the cache folder named after it are found on a
            ' case-sensitive file system too.
            _typeLibFileName = value
        End Set
    End Property

    Public Property TypeLibNumber() As String
        Get
            Return _typeLibNumber
        End Get
        Set(ByVal value As String)
            ' Stored uppercase. Setting Nothing throws.
            _typeLibNumber = value.ToUpper
        End Set
    End Property

    Public Property TypeLibraryNamespace() As String
        Get
            Return Me._TypeLibraryNamespace
        End Get
        Set(ByVal value As String)
            Me._TypeLibraryNamespace = value
        End Set
    End Property

    Public Property Version() As String
        Get
            Return Me._Version
        End Get
        Set(ByVal value As String)
            Me._Version = value
        End Set
    End Property
End Class
