Namespace FrDataBase
''' <summary>
''' Folders the programs and the library work in.
''' </summary>
Public Class FrDBConstants
    ''' <summary>
    ''' Folder of the running program (all parts are built into one folder), without a trailing "\".
    ''' </summary>
    Public Shared ReadOnly Property ApplicationPath() As String
        Get
            Return IO.Path.GetDirectoryName(GetType(FrDBConstants).Assembly.Location)
        End Get
    End Property

    ''' <summary>
    ''' Per-user data folder (study.db, Configuration_rev.dat, RevWLTmp.dic, thumbs\), created with its
    ''' thumbs folder if absent.
    ''' </summary>
    Public Shared ReadOnly Property myUserAppDataPath() As String
        Get
            Dim p As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Peldatia")
            IO.Directory.CreateDirectory(IO.Path.Combine(p, "thumbs"))
            Return p
        End Get
    End Property
End Class
End Namespace
