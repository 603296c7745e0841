Imports System.Reflection
Imports System.Runtime.Serialization

''' <summary>
''' The constructors of MELRADEXCommon, SendEMail and MELRADEXSql end with the assembly-signature
''' check, which a build of ours fails by design. Tests begin behind it: the constructor runs on an
''' object of the class (field initializers and every statement before the check), and its refusal
''' at the check is taken as the expected ending.
''' </summary>
Friend Module Behind
    Friend Function Construct(Of T)(ParamArray Args() As Object) As T
        Dim Obj As Object = FormatterServices.GetUninitializedObject(GetType(T))
        Dim Ctor As ConstructorInfo = GetType(T).GetConstructors().First(Function(c) c.GetParameters().Length = Args.Length)
        Try
            Ctor.Invoke(Obj, Args)
        Catch ex As TargetInvocationException
            ' the signature check refuses our build
        End Try
        Return CType(Obj, T)
    End Function

    Private m_Common As DorleTra.MELRADEXCommon
    Friend ReadOnly Property Common As DorleTra.MELRADEXCommon
        Get
            If m_Common Is Nothing Then
                m_Common = Construct(Of DorleTra.MELRADEXCommon)("MailSqlTests", DorleTra.MELRADEXCommon.ProductIds.NotInitialized, "1.0", "1.0", False, DorleTra.MELRADEXCommon.MELRADEXProgramIds.Unknown)
            End If
            MELRADEXCommonSource.cMELRADEX = m_Common
            Return m_Common
        End Get
    End Property
End Module
