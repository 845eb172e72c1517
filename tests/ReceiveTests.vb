''' <summary>Job 3, receive from head office (btnrecv).</summary>
Public Class ReceiveTests
    <Fact>
    Public Sub ReceiveBringsHeadOfficeCatalogueAndFlagsIt()
        Using h As New Harness()
            Dim ho = h.HeadOffice
            Harness.Exec(ho, "insert into kind (idkind, fkind, fvis) values (1, 'fixed', 1), (61, 'f61', 1), (200, 'k200', 1), (201, 'k201', null)")
            Harness.Exec(ho, "insert into main (idname, idkind, fname) values (10, 200, 'm10'), (11, 201, null)")
            Harness.Exec(ho, "insert into maincolor (idcolor, idname, fcolor) values (20, 10, 'c20'), (21, 11, 'c21')")
            Harness.Exec(ho, "insert into mainsize (idsize, idcolor, fsize) values (30, 20, 's30'), (31, 21, 's31')")
            Harness.Exec(ho, "insert into mainfarz (idfarz, idsize, ffarz) values (40, 30, 'f40'), (41, 31, 'f41')")
            Harness.Exec(ho, "insert into maindet (iddet, idfarz, fmodel, ftaxp) values (50, 40, 'd50', 14), (51, 41, null, null)")
            Harness.Exec(ho, "insert into mainunits (id, iddet, idunit, fcodeunit, fpr_s) values (60, 50, 1, 'u60', 9.5), (61, 51, 2, 'u61', null)")
            Harness.Exec(ho, "insert into extracode (id, iddet, idunit, idextracode, fcodeunit) values (70, 50, 1, 1, 'x70'), (71, 51, 2, 2, 'x71')")
            Harness.Exec(h.Branch, "insert into kind (idkind, fkind) values (1, 'old'), (61, 'old61')")
            Dim f = h.Start()
            f.btnrecv.PerformClick()
            Assert.Equal(f.btnrecv.Text, f.txtmsgrecv.Text)
            Dim b = h.Branch
            Assert.Equal("1 fixed True;61 f61 True;200 k200 True;201 k201 null", Cells(b, "select idkind, fkind, fvis from kind order by idkind"))
            Assert.Equal("10 200 m10;11 201 null", Cells(b, "select idname, idkind, fname from main order by idname"))
            Assert.Equal("20 10 c20;21 11 c21", Cells(b, "select idcolor, idname, fcolor from maincolor order by idcolor"))
            Assert.Equal("30 20 s30;31 21 s31", Cells(b, "select idsize, idcolor, fsize from mainsize order by idsize"))
            Assert.Equal("40 30 f40;41 31 f41", Cells(b, "select idfarz, idsize, ffarz from mainfarz order by idfarz"))
            Assert.Equal("50 40 d50 14;51 41 null null", Cells(b, "select iddet, idfarz, fmodel, ftaxp from maindet order by iddet"))
            Assert.Equal("60 50 u60 9.5;61 51 u61 null", Cells(b, "select id, iddet, fcodeunit, fpr_s from mainunits order by id"))
            Assert.Equal("70 50 x70;71 51 x71", Cells(b, "select id, iddet, fcodeunit from extracode order by id"))
            For Each t In {"kind", "main", "maincolor", "mainsize", "mainfarz", "maindet", "mainunits", "extracode"}
                Assert.Equal("0", Cells(ho, "select count(*) from " & t & " where fexported3 is null or fexported3 = 0"))
            Next
        End Using
    End Sub

    ''' <summary>A query's cells: values split by spaces, rows by semicolons, NULL as null.</summary>
    Private Shared Function Cells(db As String, sql As String) As String
        Return String.Join(";", Harness.Query(db, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) If(IsDBNull(v), "null", Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))))))
    End Function
End Class
