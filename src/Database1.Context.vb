' Entity Framework context exposing six entity sets, with one typed method per mapped stored
' procedure. Every wrapper turns its arguments into ObjectParameter objects, sending a NULL of the
' right type wherever an argument is Nothing. It then runs the procedure through the underlying
' ObjectContext and returns its ObjectResult, or, for udpCQUsageUpdate, an Integer count. The
' model is expected to come from mapping metadata named in the connection string, so
' OnModelCreating refuses to build one from code. Read results and output parameters before
' disposing the context, because both depend on its open connection.
Option Strict On
Option Explicit On

Imports System
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Core.Objects

''' <summary>
''' Entity sets and procedure wrappers share one connection and change tracker per instance. An
''' instance therefore suits one unit of work and should not be shared across threads, since
''' DbContext is not thread-safe.
''' </summary>
Public Class Database1Entities
    Inherits DbContext

    Public Sub New()
        ' The "name=" prefix makes Entity Framework look up a connection string with exactly that
        ' name in the application configuration. If it is missing, construction fails instead of
        ' the text being treated as a database name.
        MyBase.New("name=Database1Entities")
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' With a metadata connection string, the model is loaded from mapping files and this
        ' method is never called. Reaching it means the connection string lacks that metadata, and
        ' throwing stops a Code First model from being silently built against the database.
        Throw New UnintentionalCodeFirstException()
    End Sub

    ''' <summary>
    ''' DbContext assigns a DbSet to each of these public auto-properties during construction, so
    ''' none is Nothing on a new instance.
    ''' </summary>
    Public Property CannedQuestions() As DbSet(Of CannedQuestion)
    Public Property Configs() As DbSet(Of Config)
    Public Property Domains() As DbSet(Of Domain)
    Public Property Users() As DbSet(Of User)
    Public Property QViews() As DbSet(Of QView)
    Public Property DomainAliases() As DbSet(Of DomainAlias)

    ''' <summary>
    ''' rowsAfftd is passed through untouched, so the caller creates it with the name and type of
    ''' the procedure's output parameter. Enumerate the returned result fully before reading its
    ''' Value, because output values are filled in only after the result rows have been consumed.
    ''' </summary>
    Public Overridable Function udpQDelete(qID As Integer?, uID As Integer?, cQID As Integer?, ipAddr As String, rowsAfftd As ObjectParameter) As ObjectResult(Of udpQDelete_Result)
        ' When the argument is Nothing, the parameter carries only its Integer type, and its value
        ' reaches the database as NULL. The type is needed because a null value alone gives no
        ' store type. For example, qID = 5 sends QID = 5, and qID = Nothing sends QID = NULL.
        Dim qIDParameter As ObjectParameter = If(qID.HasValue, New ObjectParameter("QID", qID), New ObjectParameter("QID", GetType(Integer)))
    
        Dim uIDParameter As ObjectParameter = If(uID.HasValue, New ObjectParameter("UID", uID), New ObjectParameter("UID", GetType(Integer)))
    
        Dim cQIDParameter As ObjectParameter = If(cQID.HasValue, New ObjectParameter("CQID", cQID), New ObjectParameter("CQID", GetType(Integer)))
    
        ' Strings follow the same rule: Nothing is sent as NULL, while an empty string is a real
        ' value and is sent as it is.
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        ' The cast is required because DbContext implements IObjectContextAdapter explicitly. The
        ' procedure runs during this call, not on enumeration, and the ObjectResult can be
        ' enumerated only once, so copy it to a list if it must be read twice.
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpQDelete_Result)("udpQDelete", qIDParameter, uIDParameter, cQIDParameter, ipAddrParameter, rowsAfftd)
    End Function

    Public Overridable Function udpUserActivitySince(userID As Integer?, tarDate As Date?) As ObjectResult(Of udpUserActivitySince_Result)
        Dim userIDParameter As ObjectParameter = If(userID.HasValue, New ObjectParameter("UserID", userID), New ObjectParameter("UserID", GetType(Integer)))
    
        ' A missing tarDate goes out as a NULL typed as Date. How the procedure treats that NULL
        ' is decided in the database, not here.
        Dim tarDateParameter As ObjectParameter = If(tarDate.HasValue, New ObjectParameter("TarDate", tarDate), New ObjectParameter("TarDate", GetType(Date)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserActivitySince_Result)("udpUserActivitySince", userIDParameter, tarDateParameter)
    End Function

    Public Overridable Function udpUserADEMailUpdate(userID As Integer?, aDEMail As String, ipAddr As String) As ObjectResult(Of udpUserADEMailUpdate_Result)
        ' The ObjectParameter names are matched to the function import's parameter names. Renaming
        ' a string here without changing the model makes the call fail at run time, not at compile
        ' time.
        Dim userIDParameter As ObjectParameter = If(userID.HasValue, New ObjectParameter("UserID", userID), New ObjectParameter("UserID", GetType(Integer)))
    
        Dim aDEMailParameter As ObjectParameter = If(aDEMail IsNot Nothing, New ObjectParameter("ADEMail", aDEMail), New ObjectParameter("ADEMail", GetType(String)))
    
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserADEMailUpdate_Result)("udpUserADEMailUpdate", userIDParameter, aDEMailParameter, ipAddrParameter)
    End Function

    Public Overridable Function udpUserEmailAddlUpdate(uID As Integer?, origEmailAddl As String, newEmailAddl As String, ipAddr As String) As ObjectResult(Of udpUserEmailAddlUpdate_Result)
        ' Both origEmailAddl and newEmailAddl are always sent. Passing Nothing for either sends
        ' NULL rather than skipping the parameter.
        Dim uIDParameter As ObjectParameter = If(uID.HasValue, New ObjectParameter("UID", uID), New ObjectParameter("UID", GetType(Integer)))
    
        Dim origEmailAddlParameter As ObjectParameter = If(origEmailAddl IsNot Nothing, New ObjectParameter("origEmailAddl", origEmailAddl), New ObjectParameter("origEmailAddl", GetType(String)))
    
        Dim newEmailAddlParameter As ObjectParameter = If(newEmailAddl IsNot Nothing, New ObjectParameter("newEmailAddl", newEmailAddl), New ObjectParameter("newEmailAddl", GetType(String)))
    
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserEmailAddlUpdate_Result)("udpUserEmailAddlUpdate", uIDParameter, origEmailAddlParameter, newEmailAddlParameter, ipAddrParameter)
    End Function

    Public Overridable Function udpUserGetByID(uID As Integer?) As ObjectResult(Of udpUserGetByID_Result)
        Dim uIDParameter As ObjectParameter = If(uID.HasValue, New ObjectParameter("UID", uID), New ObjectParameter("UID", GetType(Integer)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserGetByID_Result)("udpUserGetByID", uIDParameter)
    End Function

    ''' <summary>
    ''' Takes only a user name and alias. The GetOrAdd variants below take the same two values plus
    ''' extra fields, so callers pick an overload by which extra data they hold.
    ''' </summary>
    Public Overridable Function udpUserIDGet(userNam As String, aliasNam As String) As ObjectResult(Of udpUserIDGet_Result)
        Dim userNamParameter As ObjectParameter = If(userNam IsNot Nothing, New ObjectParameter("UserNam", userNam), New ObjectParameter("UserNam", GetType(String)))
    
        Dim aliasNamParameter As ObjectParameter = If(aliasNam IsNot Nothing, New ObjectParameter("AliasNam", aliasNam), New ObjectParameter("AliasNam", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserIDGet_Result)("udpUserIDGet", userNamParameter, aliasNamParameter)
    End Function

    Public Overridable Function udpUserIDGetOrAdd(userNam As String, aliasNam As String, emailMain As String, emailAddl As String) As ObjectResult(Of udpUserIDGetOrAdd_Result)
        Dim userNamParameter As ObjectParameter = If(userNam IsNot Nothing, New ObjectParameter("UserNam", userNam), New ObjectParameter("UserNam", GetType(String)))
    
        Dim aliasNamParameter As ObjectParameter = If(aliasNam IsNot Nothing, New ObjectParameter("AliasNam", aliasNam), New ObjectParameter("AliasNam", GetType(String)))
    
        Dim emailMainParameter As ObjectParameter = If(emailMain IsNot Nothing, New ObjectParameter("EmailMain", emailMain), New ObjectParameter("EmailMain", GetType(String)))
    
        Dim emailAddlParameter As ObjectParameter = If(emailAddl IsNot Nothing, New ObjectParameter("EmailAddl", emailAddl), New ObjectParameter("EmailAddl", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserIDGetOrAdd_Result)("udpUserIDGetOrAdd", userNamParameter, aliasNamParameter, emailMainParameter, emailAddlParameter)
    End Function

    Public Overridable Function udpUserIDGetOrAddNoAddlEmail(userNam As String, aliasNam As String, emailMain As String, ipAddr As String, refnum As Integer?) As ObjectResult(Of udpUserIDGetOrAddNoAddlEmail_Result)
        Dim userNamParameter As ObjectParameter = If(userNam IsNot Nothing, New ObjectParameter("UserNam", userNam), New ObjectParameter("UserNam", GetType(String)))
    
        Dim aliasNamParameter As ObjectParameter = If(aliasNam IsNot Nothing, New ObjectParameter("AliasNam", aliasNam), New ObjectParameter("AliasNam", GetType(String)))
    
        Dim emailMainParameter As ObjectParameter = If(emailMain IsNot Nothing, New ObjectParameter("EmailMain", emailMain), New ObjectParameter("EmailMain", GetType(String)))
    
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        ' Refnum is the only non-string argument here. A Nothing refnum is sent as a NULL typed as
        ' Integer, just like the ID parameters.
        Dim refnumParameter As ObjectParameter = If(refnum.HasValue, New ObjectParameter("Refnum", refnum), New ObjectParameter("Refnum", GetType(Integer)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserIDGetOrAddNoAddlEmail_Result)("udpUserIDGetOrAddNoAddlEmail", userNamParameter, aliasNamParameter, emailMainParameter, ipAddrParameter, refnumParameter)
    End Function

    ''' <summary>
    ''' The non-generic ExecuteFunction returns the row count that the command reports, not a result
    ''' set. That count can differ from what the procedure writes to rowsAfftd; for example, it is
    ''' -1 when the procedure turns row counting off. No reader is left open, so rowsAfftd can be
    ''' read right after this returns.
    ''' </summary>
    Public Overridable Function udpCQUsageUpdate(cQID As Integer?, incVal As Integer?, rowsAfftd As ObjectParameter) As Integer
        Dim cQIDParameter As ObjectParameter = If(cQID.HasValue, New ObjectParameter("CQID", cQID), New ObjectParameter("CQID", GetType(Integer)))
    
        Dim incValParameter As ObjectParameter = If(incVal.HasValue, New ObjectParameter("IncVal", incVal), New ObjectParameter("IncVal", GetType(Integer)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction("udpCQUsageUpdate", cQIDParameter, incValParameter, rowsAfftd)
    End Function

    ''' <summary>
    ''' qID and userID both accept Nothing, and each then goes to the procedure as NULL. Any choice
    ''' between insert and update based on that happens in the database.
    ''' </summary>
    Public Overridable Function udpQUpsert(qID As Integer?, userID As Integer?, ipAddr As String, bData As Byte()) As ObjectResult(Of udpQUpsert_Result)
        Dim qIDParameter As ObjectParameter = If(qID.HasValue, New ObjectParameter("QID", qID), New ObjectParameter("QID", GetType(Integer)))
    
        Dim userIDParameter As ObjectParameter = If(userID.HasValue, New ObjectParameter("UserID", userID), New ObjectParameter("UserID", GetType(Integer)))
    
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        ' A Nothing bData is sent as a NULL typed as Byte(), while an empty array is a real
        ' zero-length value.
        Dim bDataParameter As ObjectParameter = If(bData IsNot Nothing, New ObjectParameter("BData", bData), New ObjectParameter("BData", GetType(Byte())))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpQUpsert_Result)("udpQUpsert", qIDParameter, userIDParameter, ipAddrParameter, bDataParameter)
    End Function

    ''' <summary>
    ''' udpUserLockoutReset and udpUserLockoutSetup take identical parameters and differ only in the
    ''' procedure name passed to ExecuteFunction. Swapping one for the other compiles and runs
    ''' without any error.
    ''' </summary>
    Public Overridable Function udpUserLockoutReset(userID As Integer?, lockoutTime As Date?) As ObjectResult(Of udpUserLockoutReset_Result)
        Dim userIDParameter As ObjectParameter = If(userID.HasValue, New ObjectParameter("UserID", userID), New ObjectParameter("UserID", GetType(Integer)))
    
        Dim lockoutTimeParameter As ObjectParameter = If(lockoutTime.HasValue, New ObjectParameter("LockoutTime", lockoutTime), New ObjectParameter("LockoutTime", GetType(Date)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserLockoutReset_Result)("udpUserLockoutReset", userIDParameter, lockoutTimeParameter)
    End Function

    Public Overridable Function udpUserLockoutSetup(userID As Integer?, lockoutTime As Date?) As ObjectResult(Of udpUserLockoutSetup_Result)
        Dim userIDParameter As ObjectParameter = If(userID.HasValue, New ObjectParameter("UserID", userID), New ObjectParameter("UserID", GetType(Integer)))
    
        Dim lockoutTimeParameter As ObjectParameter = If(lockoutTime.HasValue, New ObjectParameter("LockoutTime", lockoutTime), New ObjectParameter("LockoutTime", GetType(Date)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserLockoutSetup_Result)("udpUserLockoutSetup", userIDParameter, lockoutTimeParameter)
    End Function

    ''' <summary>
    ''' Refnum comes before ipAddr here, the reverse of udpUserIDGetOrAddNoAddlEmail. Positional
    ''' callers must follow each signature, although the ObjectParameters themselves are matched by
    ''' name.
    ''' </summary>
    Public Overridable Function udpUserIDGetOrAddNoEmail(userNam As String, aliasNam As String, refnum As Integer?, ipAddr As String) As ObjectResult(Of udpUserIDGetOrAddNoEmail_Result)
        Dim userNamParameter As ObjectParameter = If(userNam IsNot Nothing, New ObjectParameter("UserNam", userNam), New ObjectParameter("UserNam", GetType(String)))
    
        Dim aliasNamParameter As ObjectParameter = If(aliasNam IsNot Nothing, New ObjectParameter("AliasNam", aliasNam), New ObjectParameter("AliasNam", GetType(String)))
    
        Dim refnumParameter As ObjectParameter = If(refnum.HasValue, New ObjectParameter("Refnum", refnum), New ObjectParameter("Refnum", GetType(Integer)))
    
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserIDGetOrAddNoEmail_Result)("udpUserIDGetOrAddNoEmail", userNamParameter, aliasNamParameter, refnumParameter, ipAddrParameter)
    End Function

    ''' <summary>
    ''' aDEMail is sent alongside the new name in the same call. Passing Nothing sends NULL for it
    ''' rather than leaving it out.
    ''' </summary>
    Public Overridable Function udpUserIDUpdateName(uID As Integer?, userNam As String, aDEMail As String) As ObjectResult(Of udpUserIDUpdateName_Result)
        Dim uIDParameter As ObjectParameter = If(uID.HasValue, New ObjectParameter("UID", uID), New ObjectParameter("UID", GetType(Integer)))
    
        Dim userNamParameter As ObjectParameter = If(userNam IsNot Nothing, New ObjectParameter("UserNam", userNam), New ObjectParameter("UserNam", GetType(String)))
    
        Dim aDEMailParameter As ObjectParameter = If(aDEMail IsNot Nothing, New ObjectParameter("ADEMail", aDEMail), New ObjectParameter("ADEMail", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserIDUpdateName_Result)("udpUserIDUpdateName", uIDParameter, userNamParameter, aDEMailParameter)
    End Function

    ''' <summary>
    ''' With no arguments, an empty parameter list is passed. The result still has to be enumerated
    ''' before the context is disposed.
    ''' </summary>
    Public Overridable Function udpGetEmailSettings() As ObjectResult(Of udpGetEmailSettings_Result)
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpGetEmailSettings_Result)("udpGetEmailSettings")
    End Function

    Public Overridable Function udpUserActivity(userID As Integer?, actnum As Integer?, refnum As Integer?, iPAddr As String) As ObjectResult(Of udpUserActivity_Result)
        Dim userIDParameter As ObjectParameter = If(userID.HasValue, New ObjectParameter("UserID", userID), New ObjectParameter("UserID", GetType(Integer)))
    
        Dim actnumParameter As ObjectParameter = If(actnum.HasValue, New ObjectParameter("Actnum", actnum), New ObjectParameter("Actnum", GetType(Integer)))
    
        Dim refnumParameter As ObjectParameter = If(refnum.HasValue, New ObjectParameter("Refnum", refnum), New ObjectParameter("Refnum", GetType(Integer)))
    
        ' This wrapper uses the name "IPAddr" where the others use "IpAddr". The string must match
        ' this function import's own parameter name, so keep it exactly as written.
        Dim iPAddrParameter As ObjectParameter = If(iPAddr IsNot Nothing, New ObjectParameter("IPAddr", iPAddr), New ObjectParameter("IPAddr", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUserActivity_Result)("udpUserActivity", userIDParameter, actnumParameter, refnumParameter, iPAddrParameter)
    End Function

    ''' <summary>
    ''' Unlike udpUserADEMailUpdate, which identifies the user by ID, this wrapper takes a user name
    ''' plus a domain ID. A Nothing domID is sent as NULL.
    ''' </summary>
    Public Overridable Function udpUpdateADEMail(userNam As String, domID As Integer?, aDEMail As String, ipAddr As String) As ObjectResult(Of udpUpdateADEMail_Result)
        Dim userNamParameter As ObjectParameter = If(userNam IsNot Nothing, New ObjectParameter("UserNam", userNam), New ObjectParameter("UserNam", GetType(String)))
    
        Dim domIDParameter As ObjectParameter = If(domID.HasValue, New ObjectParameter("DomID", domID), New ObjectParameter("DomID", GetType(Integer)))
    
        Dim aDEMailParameter As ObjectParameter = If(aDEMail IsNot Nothing, New ObjectParameter("ADEMail", aDEMail), New ObjectParameter("ADEMail", GetType(String)))
    
        Dim ipAddrParameter As ObjectParameter = If(ipAddr IsNot Nothing, New ObjectParameter("IpAddr", ipAddr), New ObjectParameter("IpAddr", GetType(String)))
    
        Return CType(Me, IObjectContextAdapter).ObjectContext.ExecuteFunction(Of udpUpdateADEMail_Result)("udpUpdateADEMail", userNamParameter, domIDParameter, aDEMailParameter, ipAddrParameter)
    End Function

    Public Sub New(connectionString As String)
        ' Accepts either a full connection string or the "name=" form, so callers can point the
        ' context at another database. The OnModelCreating guard still applies, so the string must
        ' carry the model metadata.
        MyBase.New(connectionString)
    End Sub

End Class
