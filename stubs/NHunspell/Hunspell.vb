' Stand-in for NHunspell.dll: the class NHunspell.Hunspell with the members that NHunspellToolTip
' calls, handing the spell checking on to the native Hunspell library (Debian's libhunspell), which
' FromAssembly writes beside the program as Hunspellx64.dll or Hunspellx86.dll.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class Hunspell

    Private Declare Function dlopen Lib "libdl.so.2" (ByVal fileName As String, ByVal flags As Integer) As IntPtr
    Private Declare Function dlsym Lib "libdl.so.2" (ByVal handle As IntPtr, ByVal symbol As String) As IntPtr

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function CreateFunction(ByVal affPath As String, ByVal dicPath As String) As IntPtr
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function SpellFunction(ByVal handle As IntPtr, ByVal word As String) As Integer

    ''' <summary>
    ''' The native Hunspell object and library are never released here, whereas NHunspell's Hunspell
    ''' is IDisposable and frees its native object on Dispose.
    ''' </summary>
    Private ReadOnly hunspellHandle As IntPtr
    Private ReadOnly spellWord As SpellFunction

    Public Sub New(ByVal affFile As String, ByVal dictFile As String)
        For Each path As String In New String() {affFile, dictFile}
            If Not File.Exists(path) Then Throw New FileNotFoundException("File not found: " & path, path)
        Next

        Dim nativePath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            If(Environment.Is64BitProcess, "Hunspellx64.dll", "Hunspellx86.dll"))
        Dim library As IntPtr = If(File.Exists(nativePath), dlopen(nativePath, 2), IntPtr.Zero) ' RTLD_NOW
        If library = IntPtr.Zero Then Throw New DllNotFoundException("Hunspell DLL not found: " & nativePath)

        Dim create As CreateFunction = Marshal.GetDelegateForFunctionPointer(Of CreateFunction)(dlsym(library, "Hunspell_create"))
        spellWord = Marshal.GetDelegateForFunctionPointer(Of SpellFunction)(dlsym(library, "Hunspell_spell"))
        hunspellHandle = create(affFile.Replace("\", "/"), dictFile.Replace("\", "/"))
    End Sub

    Public Function Spell(ByVal word As String) As Boolean
        Return spellWord(hunspellHandle, word) <> 0
    End Function

End Class
