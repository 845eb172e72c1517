' Pushes this branch's master data from the local SQL Server database to a database reached
' through a linked server, and clears person records on both sides. send builds T-SQL batches in
' which unqualified table names address the local database opened with localcomp. Each @mdffrom
' placeholder is rewritten to a four-part name on the linked server, so each UPDATE copies local
' column values onto matching remote rows and each INSERT with NOT EXISTS adds local rows the
' remote side lacks. The mnu flags and the chkupdatesend and chksenddatebranch checkboxes decide
' which tables take part, and the batches run on one command in a fixed order: masters, then
' person, then receipt numbers. btndelperson_Click opens two separate connections, one deleting
' other branches' person data locally and one deleting this branch's person data remotely, and
' reports the outcome in txtmsgrecv.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.ComponentModel


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs up to three batches in sequence on one connection. An exception in any batch jumps to
    ''' the Catch, so no batch after it runs.
    ''' </summary>
    Sub send()

        Using con As New SqlConnection(localcomp)
            Try
                con.Open()
                Dim cmd As SqlCommand = con.CreateCommand()
                ' Default of 300 seconds. A numeric textbox value replaces it, and Int truncates it,
                ' so "120.7" gives 120. A value of 0 means no time limit in ADO.NET. A negative value
                ' throws here, and the Catch below reports it in txtmsgsend.
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                cmd.Connection = con
                Dim sql As String = ""
                ' Bank rows are only updated, never inserted, so a bank that exists locally but
                ' not on the remote side is not sent by this block. Both mnudefbank and
                ' chkupdatesend must be set.
                If mnudefbank = True Then
                    If chkupdatesend.Checked = True Then
                        ' The join matches program, branch and bank id, and the WHERE on the
                        ' remote alias limits it to the current branch. For example, with
                        ' Gidbranch 3 only remote banks with idbranch 3 whose idbank also exists
                        ' locally are overwritten.
                        sql = sql & " 
                
                UPDATE @mdffrom.dbo.bank 
                	  SET 
                       fno_bank=frombank.fno_bank
                      ,fvisbank=frombank.fvisbank
                      ,fbank=frombank.fbank
                      ,fbransh=frombank.fbransh
                      ,fackind=frombank.fackind
                      ,fphone1=frombank.fphone1
                      ,fphone2=frombank.fphone2
                      ,fphone3=frombank.fphone3
                      ,fphone4=frombank.fphone4
                      ,fmail=frombank.fmail
                      ,fnotebank=frombank.fnotebank
                      ,faddres=frombank.faddres
                      ,fvisa=frombank.fvisa
                      ,iduser=frombank.iduser
                      ,dateentry=frombank.dateentry
                      ,fvis=frombank.fvis
                      From bank frombank
                	  inner JOIN @mdffrom.dbo.bank tobank ON 
                	  tobank.idprogramitems=frombank.idprogramitems AND tobank.idbranch=frombank.idbranch AND tobank.idbank=frombank.idbank
                	  WHERE tobank.idprogramitems=@idprogramitems AND tobank.idbranch=@idbranch
                
                	  "
                    End If

                End If


                ' Branch dates are sent whenever chksenddatebranch is checked, whatever the mnu
                ' flags and chkupdatesend say.
                If chksenddatebranch.Checked = True Then
                    sql = sql & "UPDATE @mdffrom.dbo.branch 
                	  SET 
                       fprogdatefrom=frombranch.fprogdatefrom
                      ,fprogdateend=frombranch.fprogdateend
                      ,fdateclosed=frombranch.fdateclosed
                      ,fdatefrom=frombranch.fdatefrom
                      ,fdateto=frombranch.fdateto
                
                      From branch frombranch
                     left join  @mdffrom.dbo.branch ttbranch on ttbranch.idprogramitems=frombranch.idprogramitems and ttbranch.idbranch=frombranch.idbranch  
                	  WHERE ttbranch.idprogramitems=@idprogramitems AND ttbranch.idbranch=@idbranch 
                	"
                End If
                ' For stores the UPDATE depends on chkupdatesend, but the INSERT of missing stores
                ' runs whenever mnudefstor is set. With chkupdatesend unchecked, new stores are
                ' still sent and existing ones are left as they are.
                If mnudefstor = True Then

                    If chkupdatesend.Checked = True Then


                        sql = sql & " 

UPDATE @mdffrom.dbo.stor 
	  SET 
       fstor=fromstor.fstor
      ,fmalek=fromstor.fmalek
      ,fvis=fromstor.fvis
      ,fclosed=fromstor.fclosed
      ,fnote=fromstor.fnote
      ,fprinter=fromstor.fprinter
      ,iduser=fromstor.iduser
      ,fnew=fromstor.fnew
      ,fexported=fromstor.fexported
      ,dateentry=fromstor.dateentry
      From stor fromstor
	  inner JOIN @mdffrom.dbo.stor tostor ON 
	  tostor.idprogramitems=fromstor.idprogramitems AND tostor.idbranch=fromstor.idbranch AND tostor.idstor=fromstor.idstor
	  WHERE tostor.idprogramitems=@idprogramitems AND tostor.idbranch=@idbranch


	  "

                    End If

                    ' NOT EXISTS on the three key columns makes this insert repeatable: a second
                    ' send with no new local stores adds nothing. idcentercost is copied here but
                    ' is not in the UPDATE above, so a remote store keeps the cost center it was
                    ' first sent with.
                    sql = sql & " 

INSERT INTO @mdffrom.dbo.stor (
   [idprogramitems],
   [idbranch],
   [idstor],
   [idcentercost],
   [fstor],
   [fmalek],
   [fvis],
   [fclosed],
   [fnote],
   [fprinter],
   [iduser],
   [fnew],
   [fexported],
   [dateentry]
)
SELECT
   s.[idprogramitems],
   s.[idbranch],
   s.[idstor],
   s.[idcentercost],
   s.[fstor],
   s.[fmalek],
   s.[fvis],
   s.[fclosed],
   s.[fnote],
   s.[fprinter],
   s.[iduser],
   s.[fnew],
   s.[fexported],
   s.[dateentry]
FROM dbo.stor AS s
WHERE s.idprogramitems = @idprogramitems
  AND s.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.stor AS f
        WHERE f.idprogramitems = s.idprogramitems
          AND f.idbranch = s.idbranch
          AND f.idstor = s.idstor
      );


"
                End If

                ' Cash stores follow the bank pattern: they are only updated, and only when
                ' chkupdatesend is also checked.
                If mnudefcashstor = True Then
                    If chkupdatesend.Checked = True Then


                        sql = sql & " 

UPDATE @mdffrom.dbo.cashstor 
	  SET 
      fcashstor=fromcashstor.fcashstor
      ,fvis=fromcashstor.fvis
      ,fnote=fromcashstor.fnote
      ,iduser=fromcashstor.iduser
      ,dateentry=fromcashstor.dateentry
      FROM cashstor fromcashstor
	  inner JOIN @mdffrom.dbo.cashstor tocashstor ON 
	  tocashstor.idprogramitems=fromcashstor.idprogramitems AND tocashstor.idbranch=fromcashstor.idbranch AND tocashstor.idcashstor=fromcashstor.idcashstor
	  WHERE tocashstor.idprogramitems=@idprogramitems AND tocashstor.idbranch=@idbranch

	  "

                    End If

                End If
                ' Person groups follow the store pattern: the update is gated by chkupdatesend,
                ' and missing groups are inserted whenever mnudefgroupperson is set.
                If mnudefgroupperson = True Then
                    If chkupdatesend.Checked = True Then


                        sql = sql & " 

UPDATE @mdffrom.dbo.groupperson 
	  SET 
       fcodegroupperson=fromgroupperson.fcodegroupperson
	  ,fgroupperson=fromgroupperson.fgroupperson
      ,iduser=fromgroupperson.iduser
      ,fnew=fromgroupperson.fnew
      ,fexported=fromgroupperson.fexported
      ,dateentry=fromgroupperson.dateentry
      From groupperson fromgroupperson
	  inner JOIN @mdffrom.dbo.groupperson togroupperson ON 
	  togroupperson.idprogramitems=fromgroupperson.idprogramitems AND togroupperson.idbranch=fromgroupperson.idbranch AND togroupperson.idgroupperson=fromgroupperson.idgroupperson
	  WHERE togroupperson.idprogramitems=@idprogramitems AND togroupperson.idbranch=@idbranch

	  "

                    End If
                    sql = sql & " 

	  INSERT INTO @mdffrom.dbo.groupperson (
   [idprogramitems],
   [idbranch],
   [idgroupperson],
   [fcodegroupperson],
   [fgroupperson],
   [iduser],
   [fnew],
   [fexported],
   [dateentry]
)
SELECT
   s.[idprogramitems],
   s.[idbranch],
   s.[idgroupperson],
   s.[fcodegroupperson],
   s.[fgroupperson],
   s.[iduser],
   s.[fnew],
   s.[fexported],
   s.[dateentry]
FROM dbo.groupperson AS s
WHERE s.idprogramitems = @idprogramitems
  AND s.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.groupperson AS f
        WHERE f.idprogramitems = s.idprogramitems
          AND f.idbranch = s.idbranch
          AND f.idgroupperson = s.idgroupperson
      );


"
                End If

                ' Kinds of person are only updated, with just three columns, and only when both
                ' mnukindperson and chkupdatesend are set.
                If mnukindperson = True Then
                    If chkupdatesend.Checked = True Then


                        sql = sql & " 

      UPDATE @mdffrom.dbo.kindperson 
	  SET
	  fkindperson=fromkindperson.fkindperson
      ,dateentry=fromkindperson.dateentry
      ,fvis=fromkindperson.fvis
	  From kindperson fromkindperson
	  inner JOIN @mdffrom.dbo.kindperson tokindperson ON 
	  tokindperson.idprogramitems=fromkindperson.idprogramitems AND tokindperson.idbranch=fromkindperson.idbranch AND tokindperson.idkindperson=fromkindperson.idkindperson
	  WHERE tokindperson.idprogramitems=@idprogramitems AND tokindperson.idbranch=@idbranch

	   	  "
                    End If

                End If


                ' Runs the master batch only if some block above added text. With every flag off
                ' and chksenddatebranch unchecked, it is skipped.
                If sql <> "" Then
                    ' The placeholders are plain text replacements, so the values go into the SQL
                    ' itself and the command carries no parameters. @mdffrom becomes
                    ' linkedbtnsend, a dot and the database name in mdbimportexport, which gives
                    ' four-part names ending in .dbo.stor and so on. With Gidbranch 3, every
                    ' idbranch=@idbranch turns into idbranch=3.
                    sql = sql.Replace("@mdffrom", "linkedbtnsend." & mdbimportexport)
                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    cmd.CommandText = sql
                    ' Cleared before executing because sql is reused. The person block below
                    ' appends to it, and without this the master statements would be sent a second
                    ' time.
                    sql = ""
                    cmd.ExecuteNonQuery()
                End If
                ' Person rows are only updated here, never inserted, and only when chkupdatesend
                ' is checked. This batch runs after the master batch, so groups and stores
                ' inserted there already exist remotely when person rows are pointed at them.
                If chkupdatesend.Checked = True Then


                    sql = sql & " 

      UPDATE @mdffrom.dbo.person 
	  SET 
       idcentercost=fromperson.idcentercost
      ,idgroupperson=fromperson.idgroupperson
      ,idmandob=fromperson.idmandob
      ,fcodeperson=fromperson.fcodeperson
      ,idkindperson=fromperson.idkindperson
      ,fperson=fromperson.fperson
      ,fEperson=fromperson.fEperson
      ,fgov=fromperson.fgov
      ,fcity=fromperson.fcity
      ,fadres=fromperson.fadres
      ,ftel1=fromperson.ftel1
      ,ftel2=fromperson.ftel2
      ,ftel3=fromperson.ftel3
      ,ftel4=fromperson.ftel4
      ,femail=fromperson.femail
      ,fpictpath=fromperson.fpictpath
      ,fwarn=fromperson.fwarn
      ,fhid=fromperson.fhid
      ,fnote=fromperson.fnote
      ,fdballow=fromperson.fdballow
      ,fld=fromperson.fld
      ,fhidcr=fromperson.fhidcr
      ,fhidcrother=fromperson.fhidcrother
      ,fhidcurrent=fromperson.fhidcurrent
      ,fhiddb=fromperson.fhiddb
      ,fhiddbother=fromperson.fhiddbother
      ,fhidemp=fromperson.fhidemp
      ,fhidpartners=fromperson.fhidpartners
      ,fpict=fromperson.fpict
      ,fglobal=fromperson.fglobal
      ,ftaxcard=fromperson.ftaxcard
      ,ftaxnofile=fromperson.ftaxnofile
      ,finsuranceno=fromperson.finsuranceno
      ,fsendsmsaccok=fromperson.fsendsmsaccok
      ,country_receiver=fromperson.country_receiver
      ,governate_receiver=fromperson.governate_receiver
      ,regioncity_receiver=fromperson.regioncity_receiver
      ,street_receiver=fromperson.street_receiver
      ,buildingnumber_receiver=fromperson.buildingnumber_receiver
      ,id_receiver=fromperson.id_receiver
      ,type_receiver=fromperson.type_receiver
      ,idstorinpersondef=fromperson.idstorinpersondef
      
      From person fromperson
	  inner JOIN @mdffrom.dbo.person toperson ON 
	  toperson.idprogramitems=fromperson.idprogramitems AND toperson.idbranch=fromperson.idbranch AND toperson.idperson=fromperson.idperson
	  WHERE toperson.idprogramitems=@idprogramitems AND toperson.idbranch=@idbranch


	  "

                End If


                ' Same run-and-clear step as for the masters; it is skipped when chkupdatesend is
                ' unchecked.
                If sql <> "" Then
                    sql = sql.Replace("@mdffrom", "linkedbtnsend." & mdbimportexport)
                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    cmd.CommandText = sql
                    sql = ""
                    cmd.ExecuteNonQuery()
                End If

                ' The receipt-number tables are sent on every call with no flag check, so this
                ' batch runs unless an earlier batch threw. The key includes idcashstor, so the
                ' same idno_recpt under two cash stores counts as two rows. Existing remote rows
                ' are never updated, so a later local change to fprinted is not carried over.
                sql = sql & "
	   -- ✅ Insert into remote no_recptin if not exists
INSERT INTO @mdffrom.dbo.no_recptin (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idno_recpt],
    [fprinted],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idcashstor],
    src.[idno_recpt],
    src.[fprinted],
    src.[dateentry]
FROM dbo.no_recptin AS src
WHERE src.idprogramitems = @idprogramitems
  AND src.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.no_recptin AS dest
        WHERE dest.idprogramitems = src.idprogramitems
          AND dest.idbranch = src.idbranch
          AND dest.idcashstor = src.idcashstor
          AND dest.idno_recpt = src.idno_recpt
  );


-- ✅ Insert into remote no_recptout if not exists
INSERT INTO @mdffrom.dbo.no_recptout (
    [idprogramitems],
    [idbranch],
    [idcashstor],
    [idno_recpt],
    [fprinted],
    [dateentry]
)
SELECT
    src.[idprogramitems],
    src.[idbranch],
    src.[idcashstor],
    src.[idno_recpt],
    src.[fprinted],
    src.[dateentry]
FROM dbo.no_recptout AS src
WHERE src.idprogramitems = @idprogramitems
  AND src.idbranch = @idbranch
  AND NOT EXISTS (
        SELECT 1
        FROM @mdffrom.dbo.no_recptout AS dest
        WHERE dest.idprogramitems = src.idprogramitems
          AND dest.idbranch = src.idbranch
          AND dest.idcashstor = src.idcashstor
          AND dest.idno_recpt = src.idno_recpt
  );

"

                If sql <> "" Then
                    sql = sql.Replace("@mdffrom", "linkedbtnsend." & mdbimportexport)
                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    cmd.CommandText = sql
                    sql = ""
                    cmd.ExecuteNonQuery()
                End If





            Catch ex As Exception
                ' Appends rather than replaces, so earlier messages in txtmsgsend are kept.
                ' ex.Source names the component that raised the error.
                txtmsgsend.Text = txtmsgsend.Text & " sub send " & ex.Message & " " & ex.Source
            End Try
        End Using

    End Sub
    'btn del person
    Private Sub btndelperson_Click(sender As Object, e As EventArgs) Handles btndelperson.Click

        ' Emptied first so that the check at the end can tell whether either step wrote an error.
        txtmsgrecv.Text = ""
        ' First step: local cleanup. Its own Using and Try mean a failure here is reported but
        ' does not stop the remote step below.
        Using con As New SqlConnection(localcomp)
            Try
                con.Open()
                Dim cmd As SqlCommand = con.CreateCommand()
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                cmd.Connection = con
                Dim sql As String = ""

                ' No @mdffrom or @idprogramitems appears here, so only @idbranch is substituted.
                ' Every local person row of any other branch, across all program items, is
                ' deleted, together with the related person tables. Those tables are cleared
                ' before person itself, so rows that point at a person are removed first.
                sql = " delete from personcr where idbranch<>@idbranch
delete from persondb where idbranch<>@idbranch
delete from persondbother where idbranch<>@idbranch
delete from personcrother where idbranch<>@idbranch
delete from personcurrent where idbranch<>@idbranch
delete from personemp where idbranch<>@idbranch
delete from personpartners where idbranch<>@idbranch
delete from person where idbranch<>@idbranch "
                If sql <> "" Then
                    sql = sql.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    cmd.CommandText = sql
                    sql = ""
                    cmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' Assigns instead of appending, since the box was emptied above and this is the
                ' first possible message.
                txtmsgrecv.Text = ex.Message & " " & ex.Source
            End Try
        End Using
        ' Second step: deletes on the linked server named linkedbtnrecv, not the linkedbtnsend
        ' that send uses.
        Using con As New SqlConnection(localcomp)
            Try
                con.Open()
                Dim cmd As SqlCommand = con.CreateCommand()
                cmd.CommandTimeout = 300
                If IsNumeric(txttimeoutsendrecv.Text) Then
                    cmd.CommandTimeout = Int(txttimeoutsendrecv.Text)
                End If
                cmd.Connection = con
                Dim sql As String = ""

                ' Removes this branch's person data on the remote side, limited to the current
                ' program items and branch; other branches there are untouched. The related tables
                ' again go before person.
                sql = " 
delete from @mdffrom.dbo.personcr where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.persondb where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.persondbother where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personcrother where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personcurrent where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personemp where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.personpartners where idprogramitems=@idprogramitems and idbranch=@idbranch
delete from @mdffrom.dbo.person where idprogramitems=@idprogramitems and idbranch=@idbranch

"
                If sql <> "" Then
                    sql = sql.Replace("@mdffrom", "linkedbtnrecv." & mdbimportexport)
                    sql = sql.Replace("@idprogramitems", Gidprogramitems)
                    sql = sql.Replace("@idbranch", Gidbranch)
                    cmd.CommandText = sql
                    sql = ""
                    cmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' Appended on a new line after any message from the local step.
                txtmsgrecv.Text = txtmsgrecv.Text & Chr(13) & Chr(10) & ex.Message & " " & ex.Source
            End Try
            ' Runs after both steps. If neither wrote an error, the box is still empty and
            ' receives a fixed Arabic text followed by the button's caption.
            If txtmsgrecv.Text = "" Then txtmsgrecv.Text = "تمت عملية " & btndelperson.Text
        End Using

    End Sub

    ''' <summary>
    ''' Disposes the components container only on an explicit Dispose. The Finally makes sure the
    ''' base Form still releases its own resources even if that call throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
