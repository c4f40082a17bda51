' Writes leave-style note records, their draft copies, oversea notes and overtime drafts to the
' database through stored procedures, one procedure per public method. Every method follows the
' same path: obtain a GenericDb instance, open a new command with the "humanly" argument, set the
' procedure name and the StoredProcedure type, copy fields of a dayoff struct into "@__"-prefixed
' parameters, then execute and turn the outcome into an Integer or Boolean. NoteDetailParam is the
' one shared helper: it turns a dayoff.range.NoteDetail list into an XML string, which the
' detail-taking methods send as @__detail_str. Nothing is kept between calls, and return
' conventions differ from method to method, so callers must check each one.
Imports System.Data
Imports WELVALIA
Imports WELVALIA.CommonClass.Db


Namespace Flow.EdocUtility

    Public Class HumNoteUtility

        ''' <summary>
        ''' Sends the full note to procedure _2 and returns the scalar it yields. This includes
        ''' userestXML, the serialized detail and awayAttend, but not SupportDepid, which only
        ''' InserOverHumNote and the mode overload pass. If execution or conversion of the scalar
        ''' throws, the exception is only logged and the caller gets -1 instead of an exception.
        ''' </summary>
        Public Shared Function InsertHumNote(ByVal note_struct As dayoff.HumNoteStruct, ByVal detail As dayoff.range.NoteDetail) As Integer
            ' Logs fid under this method's tag before any database work, so a trace exists even
            ' when the command later fails.
            Cron.CronUtility.DebugLog("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", " Did=" & note_struct.fid.ToString)
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            ' NewCommand is called before CommandText and any ParametersAdd, and every method here
            ' keeps that order. Parameters added before it would not belong to the command that
            ' runs.
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_2]"
            ' The StoredProcedure type makes CommandText be treated as a procedure name rather
            ' than SQL text. The brackets keep the dotted name a single identifier.
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            ' Each struct field maps to one @__-prefixed parameter. A new field needs both a
            ' ParametersAdd here and a matching parameter in the procedure.
            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__userest_xml", note_struct.userestXML)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)
            ' NoteDetailParam runs outside the Try below. If it throws, for example because detail
            ' is Nothing and detail.Count fails, the exception reaches the caller instead of
            ' becoming -1.
            sqlconn.ParametersAdd("@__detail_str", HumNoteUtility.NoteDetailParam(detail))
            sqlconn.ParametersAdd("@__awayattend", note_struct.awayAttend)

            ' These entries record the date and time inputs and both XML payloads on every call,
            ' separately from the DebugLog entry above.
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.sd=" & note_struct.sd)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.ed=" & note_struct.ed)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.sdatetime=" & note_struct.sdatetime)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.edatetime=" & note_struct.edatetime)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.filltime=" & note_struct.filltime)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.userestXML=" & note_struct.userestXML)
            ' Despite the userestXML label, this entry records the serialized detail XML, so
            ' NoteDetailParam runs a second time just for the log.
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.userestXML=" & HumNoteUtility.NoteDetailParam(detail))

            ' -1 is what the caller gets on failure. It survives only when the assignment inside
            ' the Try does not complete.
            Dim return_val As Integer = -1

            Try
                ' The scalar is converted implicitly to Integer. A value that cannot convert
                ' throws inside the Try and leaves -1 in place.
                return_val = sqlconn.ExecuteScalar
            Catch ex As Exception
                ' Logs fid followed by the full exception text. The method then falls through and
                ' returns -1, without rethrowing.
                Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", " Did=" & note_struct.fid.ToString & ex.ToString)
            End Try
            Return return_val
        End Function

        Public Shared Function InserOverHumNote(ByVal note_struct As dayoff.HumNoteStruct, ByVal detail As dayoff.range.NoteDetail) As Integer
            Cron.CronUtility.DebugLog("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", " Did=" & note_struct.fid.ToString)
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_19]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__userest_xml", note_struct.userestXML)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)
            sqlconn.ParametersAdd("@__detail_str", HumNoteUtility.NoteDetailParam(detail))
            sqlconn.ParametersAdd("@__awayattend", note_struct.awayAttend)
            ' SupportDepid is the only parameter this method adds over InsertHumNote's detail
            ' overload.
            sqlconn.ParametersAdd("@__SupportDepid", note_struct.SupportDepid)

            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.sd=" & note_struct.sd)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.ed=" & note_struct.ed)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.sdatetime=" & note_struct.sdatetime)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.edatetime=" & note_struct.edatetime)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.filltime=" & note_struct.filltime)
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.userestXML=" & note_struct.userestXML)
            ' As in InsertHumNote, this second userestXML entry holds the detail XML and
            ' serializes the detail list again.
            Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", "note_struct.userestXML=" & HumNoteUtility.NoteDetailParam(detail))

            Dim return_val As Integer = -1

            Try
                ' A throw from execution or from the Integer conversion is caught below and leaves
                ' -1.
                return_val = sqlconn.ExecuteScalar
            Catch ex As Exception
                Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", " Did=" & note_struct.fid.ToString & ex.ToString)
            End Try
            Return return_val
        End Function

        ''' <summary>
        ''' Updates the note identified by note_struct.id through procedure _5, resending every
        ''' field plus the serialized detail. It returns 0 when id is 0 and also when the
        ''' procedure's scalar is positive; any other scalar gives 1. So 0 and 1 are not false and
        ''' true here. Exceptions are not caught and reach the caller.
        ''' </summary>
        Public Shared Function UpdateHumNote(ByVal note_struct As dayoff.HumNoteStruct, ByVal detail As dayoff.range.NoteDetail) As Integer
            ' An id of 0 means there is no row to update, so the database is not contacted and 0
            ' comes back.
            If note_struct.id = 0 Then Return 0
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_5]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__id", note_struct.id)
            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__detail_str", HumNoteUtility.NoteDetailParam(detail))
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__userest_xml", note_struct.userestXML)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)

            ' Example: a scalar of 3 returns 0, while a scalar of 0 or -2 falls through and
            ' returns 1.
            If sqlconn.ExecuteScalar > 0 Then Return 0

            Return 1

        End Function

        ''' <summary>
        ''' Inserts the note through procedure _3 without userestXML, detail XML or awayAttend,
        ''' passing a mode instead. Calling InsertHumNote with the struct alone picks this overload
        ''' with the NoteAndDetail default. Like the detail overload, it returns -1 when execution
        ''' throws, but it writes no log entries on success.
        ''' </summary>
        Public Shared Function InsertHumNote(ByVal note_struct As dayoff.HumNoteStruct, _
                Optional ByVal mode As InsertHumNoteMode = InsertHumNoteMode.NoteAndDetail) _
                    As Integer

            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_3]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)

            ' The enum goes over as its underlying integer through CInt. Renumbering
            ' InsertHumNoteMode members therefore changes what the procedure receives.
            sqlconn.ParametersAdd("@__mode", CInt(mode))

            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)

            sqlconn.ParametersAdd("@__supportDepid", note_struct.SupportDepid)
            ' -1 stays the result only if the call or conversion below throws.
            Dim return_val As Integer = -1

            Try
                return_val = sqlconn.ExecuteScalar
            Catch ex As Exception
                ' The exception is logged with fid and swallowed, so the method still returns
                ' normally with -1.
                Cron.CronUtility.Log("WELVALIA.CommonClass.Flow.EdocUtility.InsertHumNote", " Did=" & note_struct.fid.ToString & ex.ToString)
            End Try

            Return return_val
        End Function


        ''' <summary>
        ''' Writes a draft copy of the note through procedure _13, carrying mode and guid but no
        ''' detail XML, userestXML or SupportDepid. Unlike InsertHumNote there is no Try, so
        ''' execution and conversion errors reach the caller. The scalar is returned unchanged.
        ''' </summary>
        Public Shared Function InsertHumNoteTemp(ByVal note_struct As dayoff.HumNoteStruct, _
                       Optional ByVal mode As InsertHumNoteMode = InsertHumNoteMode.NoteAndDetail) As Integer
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_13]"

            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            ' The mode is converted with CInt here as well, so the draft procedure and procedure
            ' _3 receive the same number for the same enum member.
            sqlconn.ParametersAdd("@__mode", CInt(mode))
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)
            ' guid is passed by every HumNote draft method and both overtime draft methods, and by
            ' no other method in this class.
            sqlconn.ParametersAdd("@__guid", note_struct.guid)
            Return sqlconn.ExecuteScalar
        End Function


        ''' <summary>
        ''' Detail overload of the draft insert. Procedure _6 receives the serialized detail and
        ''' userestXML instead of a mode. The scalar is returned directly, with no exception
        ''' handling and no logging.
        ''' </summary>
        Public Shared Function InsertHumNoteTemp(ByVal note_struct As dayoff.HumNoteStruct, ByVal detail As dayoff.range.NoteDetail) As Integer
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_6]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            ' A Nothing detail makes NoteDetailParam throw on detail.Count. Nothing is caught in
            ' this method, so the exception reaches the caller.
            sqlconn.ParametersAdd("@__detail_str", HumNoteUtility.NoteDetailParam(detail))
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__userest_xml", note_struct.userestXML)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)
            sqlconn.ParametersAdd("@__guid", note_struct.guid)


            Return sqlconn.ExecuteScalar
        End Function

        ''' <summary>
        ''' Updates the draft row with note_struct.id through procedure _7, sending the detail XML
        ''' and guid. It maps results the same way as UpdateHumNote: 0 for an id of 0 or a positive
        ''' scalar, 1 otherwise.
        ''' </summary>
        Public Shared Function UpdateHumNoteTemp(ByVal note_struct As dayoff.HumNoteStruct, ByVal detail As dayoff.range.NoteDetail) As Integer
            ' The same id guard as UpdateHumNote: an unsaved draft (id 0) skips the database and
            ' returns 0.
            If note_struct.id = 0 Then Return 0
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_7]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__id", note_struct.id)
            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__detail_str", HumNoteUtility.NoteDetailParam(detail))
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__userest_xml", note_struct.userestXML)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)
            sqlconn.ParametersAdd("@__guid", note_struct.guid)

            ' A positive scalar maps to 0 and anything else to 1, as in UpdateHumNote.
            If sqlconn.ExecuteScalar > 0 Then Return 0

            Return 1
        End Function

        ''' <summary>
        ''' Mode variant of the draft update, using procedure _14. It omits the detail XML but still
        ''' sends userestXML, unlike the mode variant of InsertHumNoteTemp, which sends neither. It
        ''' returns 0 for an id of 0 or a positive scalar, and 1 otherwise.
        ''' </summary>
        Public Shared Function UpdateHumNoteTemp(ByVal note_struct As dayoff.HumNoteStruct, _
                Optional ByVal mode As InsertHumNoteMode = InsertHumNoteMode.NoteAndDetail) _
                    As Integer
            If note_struct.id = 0 Then Return 0
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_14]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__id", note_struct.id)
            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__allow", note_struct.allow)
            sqlconn.ParametersAdd("@__oagent", note_struct.oagent)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__ask", note_struct.ask)
            sqlconn.ParametersAdd("@__limitdate", note_struct.limitdate)
            sqlconn.ParametersAdd("@__from", note_struct.from)
            sqlconn.ParametersAdd("@__origin", note_struct.origin)
            sqlconn.ParametersAdd("@__money", note_struct.money)
            sqlconn.ParametersAdd("@__special", note_struct.special)
            sqlconn.ParametersAdd("@__flag", note_struct.flag)
            sqlconn.ParametersAdd("@__agent_act", note_struct.agent_act)
            sqlconn.ParametersAdd("@__haveflow", note_struct.haveflow)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            ' The mode is passed as its integer value, matching the mode variant of
            ' InsertHumNoteTemp.
            sqlconn.ParametersAdd("@__mode", CInt(mode))
            sqlconn.ParametersAdd("@__isoversea", note_struct.isoversea)
            sqlconn.ParametersAdd("@__dayMins", note_struct.dayMins)
            sqlconn.ParametersAdd("@__userest_xml", note_struct.userestXML)
            sqlconn.ParametersAdd("@__projectId", note_struct.ProjectId)
            sqlconn.ParametersAdd("@__guid", note_struct.guid)

            If sqlconn.ExecuteScalar > 0 Then Return 0

            Return 1
        End Function

        ''' <summary>
        ''' Links an overtime draft id to a note id through procedure _17 and returns the scalar
        ''' unchanged. Neither id is checked here, so 0 or negative ids reach the procedure as
        ''' given.
        ''' </summary>
        Public Shared Function InsertHumOvertimeNoteTempJoin( _
                ByVal overtimeNoteTempId As Integer, ByVal humNoteId As Integer) _
                    As Integer
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_17]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__overtimeNoteTempId", overtimeNoteTempId)
            sqlconn.ParametersAdd("@__humNoteId", humNoteId)

            Return sqlconn.ExecuteScalar
        End Function

        ''' <summary>
        ''' Deletes the note draft with the given id through procedure _10. It returns True only
        ''' when the scalar is positive; zero or negative gives False. Exceptions propagate to the
        ''' caller.
        ''' </summary>
        Public Shared Function DeleteHumNoteTemp(ByVal humNoteTempId As Integer) As Boolean
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_10]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            ' The parameter is named @__humntt_id, not @__id, so the name must stay in step with
            ' procedure _10.
            sqlconn.ParametersAdd("@__humntt_id", humNoteTempId)

            If sqlconn.ExecuteScalar > 0 Then Return True

            Return False
        End Function

        '---------------------------------------------------------------------------------

        Public Shared Function InsertOverseaNote(ByVal note_struct As dayoff.HumOverseaNoteStruct) As Integer
            ' Inserts an oversea note through procedure _4 from a HumOverseaNoteStruct and returns
            ' the scalar unchanged, without catching exceptions. Compared with the HumNote inserts
            ' it sends no allow, oagent, ask, limitdate or mode. It adds type, desc, isChina,
            ' budgetSource and relativeDoc.
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_4]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)

            sqlconn.ParametersAdd("@__type", note_struct.type)
            sqlconn.ParametersAdd("@__desc", note_struct.desc)
            sqlconn.ParametersAdd("@__isChina", note_struct.isChina)
            sqlconn.ParametersAdd("@__budgetSource", note_struct.budgetSource)
            sqlconn.ParametersAdd("@__relativeDoc", note_struct.relativeDoc)

            ' These five fields are sent only by this insert. The oversea draft insert and update
            ' do not pass them.
            sqlconn.ParametersAdd("@__placeDrop", note_struct.placeDrop)
            sqlconn.ParametersAdd("@__reportTarget", note_struct.reportTarget)
            sqlconn.ParametersAdd("@__email", note_struct.email)
            sqlconn.ParametersAdd("@__assitant", note_struct.assitant)
            sqlconn.ParametersAdd("@__assitanttel", note_struct.assitanttel)

            Return sqlconn.ExecuteScalar
        End Function

        ''' <summary>
        ''' Draft counterpart of InsertOverseaNote, using procedure _8. It sends the same fields
        ''' except placeDrop, reportTarget, email, assitant and assitanttel. No guid is sent, unlike
        ''' the HumNote draft methods.
        ''' </summary>
        Public Shared Function InsertOverseaNoteTemp(ByVal note_struct As dayoff.HumOverseaNoteStruct) As Integer
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_8]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)

            sqlconn.ParametersAdd("@__type", note_struct.type)
            sqlconn.ParametersAdd("@__desc", note_struct.desc)
            sqlconn.ParametersAdd("@__isChina", note_struct.isChina)
            sqlconn.ParametersAdd("@__budgetSource", note_struct.budgetSource)
            sqlconn.ParametersAdd("@__relativeDoc", note_struct.relativeDoc)

            Return sqlconn.ExecuteScalar
        End Function

        ''' <summary>
        ''' Updates the oversea draft with note_struct.id through procedure _9. Unlike
        ''' UpdateHumNoteTemp, the scalar is returned as is rather than mapped to 0 or 1. A 0 from
        ''' the id guard therefore looks the same as a procedure result of 0.
        ''' </summary>
        Public Shared Function UpdateOverseaNoteTemp(ByVal note_struct As dayoff.HumOverseaNoteStruct) As Integer
            If note_struct.id = 0 Then Return 0
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_9]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__id", note_struct.id)
            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)

            sqlconn.ParametersAdd("@__type", note_struct.type)
            sqlconn.ParametersAdd("@__desc", note_struct.desc)
            sqlconn.ParametersAdd("@__isChina", note_struct.isChina)
            sqlconn.ParametersAdd("@__budgetSource", note_struct.budgetSource)
            sqlconn.ParametersAdd("@__relativeDoc", note_struct.relativeDoc)

            ' The raw scalar is returned, with no positive-to-0 mapping as in the HumNote updates.
            Return sqlconn.ExecuteScalar
        End Function

        '----------------------------------------------------------------------------------------------------
        ' 加班 -start

        Public Shared Function InsertOvertimeNoteTemp(ByVal note_struct As dayoff.HumOvertimeNoteStruct) As Integer
            ' Inserts an overtime draft through procedure _15, including guid, engineeringCodeId
            ' and projectId. The struct here spells it projectId, while HumNoteStruct uses
            ' ProjectId. It returns the scalar unchanged and lets exceptions through.
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_15]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure


            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__type", note_struct.type)
            sqlconn.ParametersAdd("@__desc", note_struct.desc)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__guid", note_struct.guid)
            ' engineeringCodeId is sent only by the two overtime draft methods.
            sqlconn.ParametersAdd("@__engineeringCodeId", note_struct.engineeringCodeId)
            sqlconn.ParametersAdd("@__projectId", note_struct.projectId)
            Return sqlconn.ExecuteScalar
        End Function

        Public Shared Function UpdateOvertimeNoteTemp(ByVal note_struct As dayoff.HumOvertimeNoteStruct) As Integer
            If note_struct.id = 0 Then Return 0
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_16]"

            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__id", note_struct.id)
            sqlconn.ParametersAdd("@__fid", note_struct.fid)
            sqlconn.ParametersAdd("@__uid", note_struct.uid)
            sqlconn.ParametersAdd("@__sd", note_struct.sd)
            sqlconn.ParametersAdd("@__ed", note_struct.ed)
            sqlconn.ParametersAdd("@__type", note_struct.type)
            sqlconn.ParametersAdd("@__desc", note_struct.desc)
            sqlconn.ParametersAdd("@__sdatetime", note_struct.sdatetime)
            sqlconn.ParametersAdd("@__edatetime", note_struct.edatetime)
            sqlconn.ParametersAdd("@__vaid", note_struct.vaid)
            sqlconn.ParametersAdd("@__st", note_struct.st)
            sqlconn.ParametersAdd("@__et", note_struct.et)
            sqlconn.ParametersAdd("@__total", note_struct.total)
            sqlconn.ParametersAdd("@__verify", note_struct.verify)
            sqlconn.ParametersAdd("@__agent", note_struct.agent)
            sqlconn.ParametersAdd("@__place", note_struct.place)
            sqlconn.ParametersAdd("@__memo", note_struct.memo)
            sqlconn.ParametersAdd("@__reason", note_struct.reason)
            sqlconn.ParametersAdd("@__filluid", note_struct.filluid)
            sqlconn.ParametersAdd("@__filltime", note_struct.filltime)
            sqlconn.ParametersAdd("@__admin", note_struct.admin)
            sqlconn.ParametersAdd("@__guid", note_struct.guid)
            sqlconn.ParametersAdd("@__engineeringCodeId", note_struct.engineeringCodeId)
            sqlconn.ParametersAdd("@__projectId", note_struct.projectId)
            Return sqlconn.ExecuteScalar
        End Function

        ' 加班 -end
        '---------------------------------------------------------------------------------

        Public Shared Function DeleteHumOverseaNoteTemp(ByVal humOverseaNoteTempId As Integer, _
                Optional ByVal deleteHumOverseaNoteTempModeValue As DeleteHumOverseaNoteTempMode = DeleteHumOverseaNoteTempMode.HumOverseaNoteTemp) As Boolean

            ' Deletes an oversea draft through procedure _11. The mode defaults to
            ' HumOverseaNoteTemp and is sent in @__mode as its integer value. It returns True only
            ' for a positive scalar, and exceptions propagate.
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_11]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            ' The id parameter is named @__humont_id, which is also the column name
            ' GetHumOverseaNoteTempId reads.
            sqlconn.ParametersAdd("@__humont_id", humOverseaNoteTempId)
            sqlconn.ParametersAdd("@__mode", CInt(deleteHumOverseaNoteTempModeValue))

            If sqlconn.ExecuteScalar > 0 Then Return True
            Return False


        End Function

        ''' <summary>
        ''' Overtime counterpart of DeleteHumOverseaNoteTemp, using procedure _18. Its mode is a
        ''' plain Integer defaulting to 0 rather than an enum, so any value is passed through
        ''' unchecked.
        ''' </summary>
        Public Shared Function DeleteHumOvertimeNoteTemp(ByVal humOvertimeNoteTempId As Integer, _
                Optional ByVal deleteHumOvertimeNoteTempModeValue As Integer = 0) As Boolean

            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_18]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__humotnt_id", humOvertimeNoteTempId)
            sqlconn.ParametersAdd("@__mode", deleteHumOvertimeNoteTempModeValue)

            ' A positive scalar gives True; zero or negative gives False.
            If sqlconn.ExecuteScalar > 0 Then Return True
            Return False

        End Function

        ''' <summary>
        ''' Writes the per-day detail rows for an existing note id through procedure _1. The note's
        ''' uid, vaid, agent and admin are passed separately instead of as a struct. Success is
        ''' judged by ExecuteNonQuery rather than ExecuteScalar.
        ''' </summary>
        Public Shared Function InsertHumNoteDetail(ByVal noteid As Integer, ByVal uid As Integer, _
                                                   ByVal vaid As Integer, ByVal agent As Integer, ByVal admin As Integer, _
                                                   ByVal detail As dayoff.range.NoteDetail) As Boolean
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_1]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__uid", uid)
            sqlconn.ParametersAdd("@__noteid", noteid)
            sqlconn.ParametersAdd("@__vaid", vaid)
            sqlconn.ParametersAdd("@__agent", agent)
            sqlconn.ParametersAdd("@__admin", admin)
            sqlconn.ParametersAdd("@__detail_str", HumNoteUtility.NoteDetailParam(detail))
            ' True only when the count from ExecuteNonQuery is positive. A zero or negative count
            ' falls through to False.
            If sqlconn.ExecuteNonQuery > 0 Then
                Return True
            End If

            Return False

        End Function

        Public Shared Function NoteDetailParam(ByVal detail As dayoff.range.NoteDetail) As String
            Dim param As Utility.XmlParameter
            param = New WELVALIA.CommonClass.Utility.XmlParameter("root")
            Dim i As Integer
            ' Indexes run from 0 to Count - 1, so with Count 0 the body never runs. Example: three
            ' items produce three AddParam calls and 33 values.
            For i = 0 To detail.Count - 1
                param.AddParam()
                ' The date uses the fixed pattern yyyy-MM-dd, so the layout does not depend on the
                ' caller's culture settings.
                param.AddParamValue("date_d", detail.Item(i).dated.ToString("yyyy-MM-dd"), Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("st", detail.Item(i).st, Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("et", detail.Item(i).et, Utility.XmlParameterElementMode.ElementCDATA)
                ' CStr converts with the current culture. If total, allow or agent holds a
                ' fractional value, the decimal separator depends on that culture.
                param.AddParamValue("total", CStr(detail.Item(i).total), Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("allow", CStr(detail.Item(i).allow), Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("agent", CStr(detail.Item(i).agent), Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("workplace", detail.Item(i).workplace, Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("workcontent", detail.Item(i).workcontent, Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("memo", detail.Item(i).memo, Utility.XmlParameterElementMode.ElementCDATA)
                ' Sdatetime_str and Edatetime_str are already strings on the item, so they pass
                ' through here without formatting.
                param.AddParamValue("sdatetime", detail.Item(i).Sdatetime_str, Utility.XmlParameterElementMode.ElementCDATA)
                param.AddParamValue("edatetime", detail.Item(i).Edatetime_str, Utility.XmlParameterElementMode.ElementCDATA)
            Next
            ' InnerXml is read only after the loop, so the string covers every item added above.
            Return param.InnerXml
        End Function

        ''' <summary>
        ''' Looks up, through procedure _12, the oversea draft id linked to a note draft id. Only
        ''' the first row's humont_id column is read, and any further rows are ignored. An empty
        ''' result gives 0. A DBNull in that column would make CInt throw.
        ''' </summary>
        Public Shared Function GetHumOverseaNoteTempId(ByVal humNoteTempId As Integer) As Integer
            Dim sqlconn As GenericDb
            sqlconn = GenericDb.GetDbInstance
            sqlconn.NewCommand("humanly")

            sqlconn.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.HumNoteUtility_12]"
            sqlconn.CommandType = Data.CommandType.StoredProcedure

            sqlconn.ParametersAdd("@__id", humNoteTempId)
            Dim dt As DataTable
            dt = sqlconn.GetDataTable("")
            ' Checking Rows.Count first keeps Rows(0) from throwing when the procedure returns no
            ' rows.
            If dt.Rows.Count > 0 Then
                Return CInt(dt.Rows(0)("humont_id"))
            End If
            Return 0
        End Function

    End Class

End Namespace
