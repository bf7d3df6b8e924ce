Imports System.Resources

Namespace My.Resources
    ''' <summary>
    ''' Validation messages of the data annotations (Resources/DataValidation*.resx). The
    ''' annotations read them through public shared properties.
    ''' </summary>
    Public Class DataValidation
        ''' <summary>
        ''' Created on first use of the class and shared by every property below; the base name and
        ''' this assembly tell it where to find the DataValidation resources.
        ''' </summary>
        Private Shared ReadOnly Resources As New ResourceManager("AuroraWeb.DataValidation", GetType(DataValidation).Assembly)

        ''' <summary>
        ''' Looks the key up in the calling thread's current UI culture, so each request gets its
        ''' own language, with the ResourceManager falling back to less specific cultures as usual.
        ''' When no text is found, the key itself is returned, so a missing entry shows up on screen
        ''' as its key name rather than as an empty message.
        ''' </summary>
        Private Shared Function GetText(key As String) As String
            Return If(Resources.GetString(key, Threading.Thread.CurrentThread.CurrentUICulture), key)
        End Function

        Public Shared ReadOnly Property DataTypeEmail As String
            Get
                ' Every property passes its own name through NameOf, so each property name must
                ' stay identical to its resx key. Renaming a property silently changes the key:
                ' this one reads the entry "DataTypeEmail".
                Return GetText(NameOf(DataTypeEmail))
            End Get
        End Property

        Public Shared ReadOnly Property LengthGivenName As String
            Get
                Return GetText(NameOf(LengthGivenName))
            End Get
        End Property

        Public Shared ReadOnly Property LengthMiddleName As String
            Get
                Return GetText(NameOf(LengthMiddleName))
            End Get
        End Property

        Public Shared ReadOnly Property LengthName As String
            Get
                Return GetText(NameOf(LengthName))
            End Get
        End Property

        Public Shared ReadOnly Property LengthSurname As String
            Get
                Return GetText(NameOf(LengthSurname))
            End Get
        End Property

        Public Shared ReadOnly Property LengthUserPassword As String
            Get
                Return GetText(NameOf(LengthUserPassword))
            End Get
        End Property

        Public Shared ReadOnly Property LengthValue As String
            Get
                Return GetText(NameOf(LengthValue))
            End Get
        End Property

        Public Shared ReadOnly Property PasswordDoesNotMatch As String
            Get
                Return GetText(NameOf(PasswordDoesNotMatch))
            End Get
        End Property

        Public Shared ReadOnly Property PasswordRequired As String
            Get
                Return GetText(NameOf(PasswordRequired))
            End Get
        End Property

        ''' <summary>
        ''' Only the message text lives here. The numeric range itself is set where the annotation
        ''' is applied.
        ''' </summary>
        Public Shared ReadOnly Property RangeLimitedUses As String
            Get
                Return GetText(NameOf(RangeLimitedUses))
            End Get
        End Property

        Public Shared ReadOnly Property RequiredCardNumber As String
            Get
                Return GetText(NameOf(RequiredCardNumber))
            End Get
        End Property

        Public Shared ReadOnly Property RequiredGivenName As String
            Get
                Return GetText(NameOf(RequiredGivenName))
            End Get
        End Property

        Public Shared ReadOnly Property RequiredSurname As String
            Get
                Return GetText(NameOf(RequiredSurname))
            End Get
        End Property

        ''' <summary>
        ''' Nothing is cached. Each read does a fresh lookup, so a change of UI culture takes effect
        ''' on the next validation.
        ''' </summary>
        Public Shared ReadOnly Property RequiredUserName As String
            Get
                Return GetText(NameOf(RequiredUserName))
            End Get
        End Property
    End Class
End Namespace
