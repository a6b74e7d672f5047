' Stand-in for the FreeImageAPI .NET wrapper that the suite was written against; no package serves
' it. It holds only the members that the suite calls and hands each to Debian's FreeImage library
' (libfreeimage3). The wrapper's UInt32 handles are numbers that stand for the library's pointers.
Imports System.Runtime.InteropServices

''' <summary>
''' Only six of FreeImage's format numbers are named here, while the library and its .NET wrapper
''' define many more (FIF_PCX, FIF_TARGA and others), so GetFileType can return a number this enum
''' has no name for.
''' </summary>
Public Enum FREE_IMAGE_FORMAT
    FIF_UNKNOWN = -1
    FIF_BMP = 0
    FIF_ICO = 1
    FIF_JPEG = 2
    FIF_PNG = 13
    FIF_TIFF = 18
    FIF_GIF = 25
End Enum

Public NotInheritable Class FreeImage

    Private Const Library As String = "libfreeimage.so.3"
    Private Shared ReadOnly pointers As New Dictionary(Of UInt32, IntPtr)
    Private Shared lastHandle As UInt32 = 0

    <DllImport(Library)> Private Shared Function FreeImage_GetFileType(ByVal filename As String, ByVal size As Integer) As FREE_IMAGE_FORMAT
    End Function
    <DllImport(Library)> Private Shared Function FreeImage_Load(ByVal format As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport(Library)> Private Shared Function FreeImage_Save(ByVal format As FREE_IMAGE_FORMAT, ByVal dib As IntPtr, ByVal filename As String, ByVal flags As Integer) As Boolean
    End Function
    <DllImport(Library)> Private Shared Sub FreeImage_Unload(ByVal dib As IntPtr)
    End Sub
    <DllImport(Library)> Private Shared Function FreeImage_OpenMultiBitmap(ByVal format As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal createNew As Boolean, ByVal [readOnly] As Boolean, ByVal keepCacheInMemory As Boolean, ByVal flags As Integer) As IntPtr
    End Function
    <DllImport(Library)> Private Shared Function FreeImage_CloseMultiBitmap(ByVal bitmap As IntPtr, ByVal flags As Integer) As Boolean
    End Function
    <DllImport(Library)> Private Shared Function FreeImage_GetPageCount(ByVal bitmap As IntPtr) As Integer
    End Function
    <DllImport(Library)> Private Shared Sub FreeImage_AppendPage(ByVal bitmap As IntPtr, ByVal data As IntPtr)
    End Sub
    <DllImport(Library)> Private Shared Sub FreeImage_InsertPage(ByVal bitmap As IntPtr, ByVal page As Integer, ByVal data As IntPtr)
    End Sub
    <DllImport(Library)> Private Shared Sub FreeImage_DeletePage(ByVal bitmap As IntPtr, ByVal page As Integer)
    End Sub
    <DllImport(Library)> Private Shared Function FreeImage_MovePage(ByVal bitmap As IntPtr, ByVal target As Integer, ByVal source As Integer) As Boolean
    End Function
    <DllImport(Library)> Private Shared Function FreeImage_LockPage(ByVal bitmap As IntPtr, ByVal page As Integer) As IntPtr
    End Function
    <DllImport(Library)> Private Shared Sub FreeImage_UnlockPage(ByVal bitmap As IntPtr, ByVal data As IntPtr, ByVal changed As Boolean)
    End Sub

    ' A number for a pointer of the library; 0 for none, as the library's NULL.
    Private Shared Function Handle(ByVal pointer As IntPtr) As UInt32
        If pointer = IntPtr.Zero Then Return 0
        SyncLock pointers
            lastHandle += 1UI
            pointers(lastHandle) = pointer
            Return lastHandle
        End SyncLock
    End Function

    Private Shared Function Pointer(ByVal handle As UInt32) As IntPtr
        SyncLock pointers
            If pointers.ContainsKey(handle) Then Return pointers(handle)
        End SyncLock
        Return IntPtr.Zero
    End Function

    Private Shared Function Release(ByVal handle As UInt32) As IntPtr
        Release = Pointer(handle)
        SyncLock pointers
            pointers.Remove(handle)
        End SyncLock
    End Function

    Public Shared Function GetFileType(ByVal filename As String, ByVal size As Integer) As FREE_IMAGE_FORMAT
        Return FreeImage_GetFileType(filename, size)
    End Function

    Public Shared Function Load(ByVal format As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal flags As Integer) As UInt32
        Return Handle(FreeImage_Load(format, filename, flags))
    End Function

    Public Shared Function Save(ByVal format As FREE_IMAGE_FORMAT, ByVal dib As UInt32, ByVal filename As String, ByVal flags As Integer) As Boolean
        Return FreeImage_Save(format, Pointer(dib), filename, flags)
    End Function

    Public Shared Sub Unload(ByVal dib As UInt32)
        FreeImage_Unload(Release(dib))
    End Sub

    Public Shared Function OpenMultiBitmap(ByVal format As FREE_IMAGE_FORMAT, ByVal filename As String, ByVal createNew As Boolean, ByVal [readOnly] As Boolean, ByVal keepCacheInMemory As Boolean, ByVal flags As Integer) As UInt32
        Return Handle(FreeImage_OpenMultiBitmap(format, filename, createNew, [readOnly], keepCacheInMemory, flags))
    End Function

    Public Shared Function CloseMultiBitmap(ByVal bitmap As UInt32, ByVal flags As Integer) As Boolean
        Return FreeImage_CloseMultiBitmap(Release(bitmap), flags)
    End Function

    Public Shared Function GetPageCount(ByVal bitmap As UInt32) As Integer
        Return FreeImage_GetPageCount(Pointer(bitmap))
    End Function

    Public Shared Sub AppendPage(ByVal bitmap As UInt32, ByVal data As UInt32)
        FreeImage_AppendPage(Pointer(bitmap), Pointer(data))
    End Sub

    Public Shared Sub InsertPage(ByVal bitmap As UInt32, ByVal page As Integer, ByVal data As UInt32)
        FreeImage_InsertPage(Pointer(bitmap), page, Pointer(data))
    End Sub

    Public Shared Sub DeletePage(ByVal bitmap As UInt32, ByVal page As Integer)
        FreeImage_DeletePage(Pointer(bitmap), page)
    End Sub

    Public Shared Function MovePage(ByVal bitmap As UInt32, ByVal target As Integer, ByVal source As Integer) As Boolean
        Return FreeImage_MovePage(Pointer(bitmap), target, source)
    End Function

    Public Shared Function LockPage(ByVal bitmap As UInt32, ByVal page As Integer) As UInt32
        Return Handle(FreeImage_LockPage(Pointer(bitmap), page))
    End Function

    Public Shared Sub UnlockPage(ByVal bitmap As UInt32, ByVal page As UInt32, ByVal changed As Boolean)
        FreeImage_UnlockPage(Pointer(bitmap), Release(page), changed)
    End Sub

End Class
