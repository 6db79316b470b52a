/*
 * Runs CText's static lookups against seeded rows. Because xUnit builds a new class instance per
 * test, the constructor deletes and re-inserts those rows and constructs CText before every test.
 * Each test then asserts what the lookups return for those rows, including case handling,
 * ordering, fallbacks and empty results.
 */
using System;
using System.Data.SqlClient;
using System.Linq;
using Xunit;
using T = CText.CText;

// CText through the SQL Server stand-in, on its own rows: texts/options "CT.", messages 9100-9199,
// question lists ID1 91-92, formulas F1 91-92.
public class CTextTests
{
    /// <summary>
    /// The port falls back to SQLSERVER_PORT and then 14330, which is the same rule the SQL Server
    /// process in stubs uses to pick its listening port.
    /// </summary>
    static readonly string cs = "Data Source=127.0.0.1," + (Environment.GetEnvironmentVariable("SQLSERVER_PORT") ?? "14330")
        + ";Initial Catalog=medfasop;User ID=sa;Password=sa";

    /// <summary>
    /// Deleting first lets reruns start from the same rows. Options (3,1,2) and formula ids (5.2,
    /// 5.1, 3.9) are inserted out of order so the tests can see that the lookups sort them.
    /// </summary>
    const string Data = @"
DELETE FROM T_Text WHERE ID LIKE 'CT.%'; DELETE FROM T_Option WHERE ID LIKE 'CT.%';
DELETE FROM T_MsgHandler WHERE ID BETWEEN 9100 AND 9199;
DELETE FROM T_CaseHistoryMeta WHERE ID1 IN (91,92); DELETE FROM T_ConsultationMeta WHERE ID1 IN (91,92);
DELETE FROM T_Formula2ID WHERE F1 IN (91,92);
INSERT INTO T_Text VALUES ('CT.A','Alpha','AlphaF','',''), ('CT.H1','Label^help e','LabelF^help f','',''),
 ('CT.h2','L2^help e2','L2F','','');
INSERT INTO T_Option VALUES ('CT.O',3,'three','','',''), ('CT.O',1,'one','','',''), ('CT.O',2,'two','','','');
INSERT INTO T_MsgHandler VALUES (9100,'Msg','','','','Help','','',''), (9101,'NoHelp','','','','','','','');
INSERT INTO T_CaseHistoryMeta VALUES (91,0,'Beta','','','',NULL,NULL), (92,0,'Alpha','','','',9,NULL),
 (91,1,'B q','','','',2,true), (91,2,'A q','','','',2,NULL), (91,3,'Z','','','',1,false);
INSERT INTO T_ConsultationMeta VALUES (91,0,'Beta','','','',NULL,NULL), (92,0,'Alpha','','','',9,NULL),
 (91,1,'B q','','','',2,'x+y'), (91,2,'A q','','','',2,NULL), (91,3,'Z','','','',1,'z');
INSERT INTO T_Formula2ID VALUES (91,1,5,2), (91,1,5,1), (91,1,3,9), (92,1,1,1)";

    public CTextTests()
    {
        using (var cn = new SqlConnection(cs))
        {
            cn.Open();
            new SqlCommand(Data, cn).ExecuteNonQuery();
        }
        // A static readonly field cannot be passed by ref outside a static constructor, so the
        // constructor gets a local copy.
        string c = cs;
        new T(ref c);
    }

    /// <summary>
    /// Keeps only entries of lists 91 and 92, so other rows in the tables cannot change the result.
    /// Each entry is written as id1.id2, with y appended when yesno is set; for example, entry 91,1
    /// with yesno set gives "91.1y".
    /// </summary>
    static string Ids(System.Collections.ArrayList l) =>
        string.Join(" ", l.Cast<T.sMeta>().Where(m => m.id1 >= 91 && m.id1 <= 92).Select(m => m.id1 + "." + m.id2 + (m.yesno ? "y" : "")));

    [Fact]
    public void TextsAndOptionsInUserLanguageAndOrder()
    {
        Assert.Equal("Alpha", T.GetText("ct.a"));
        Assert.Equal("", T.GetText("CT.NONE"));
        Assert.Equal(new[] { "1one", "2two", "3three" }, T.GetOption("ct.o").Cast<T.sOption>().Select(o => o.opt + o.text));
        Assert.Empty(T.GetOption("CT.NONE"));
    }

    [Fact]
    public void HelpFromPdfLanguageElseDbLanguage()
    {
        // Constructed with 'E' and 'F', the label before ^ stays English but the help comes from
        // the F column. CT.h2 has no help in its F text, so its English help is kept. The
        // tab-separated extra entry makes "§" give "Tabs", trimmed.
        Assert.Equal("Label^help e", T.GetText("CT.H1"));
        string c = cs;
        new T(ref c, 'E', 'F', "§\tTabs ");
        Assert.Equal("Label^help f", T.GetText("CT.H1"));
        Assert.Equal("L2^help e2", T.GetText("CT.H2"));
        Assert.Equal("Tabs", T.GetText("§"));
    }

    [Fact]
    public void MsgHandlerKnownAndUnknown()
    {
        var m = T.GetMsgHandler(9100);
        // hashelp follows whether help is non-empty; an unknown number gives the number itself as
        // the message.
        Assert.Equal("Msg|Help|True", m.msg + "|" + m.help + "|" + m.hashelp);
        m = T.GetMsgHandler(9101);
        Assert.Equal("NoHelp||False", m.msg + "|" + m.help + "|" + m.hashelp);
        m = T.GetMsgHandler(9199);
        Assert.Equal("9199||False", m.msg + "|" + m.help + "|" + m.hashelp);
    }

    [Fact]
    public void CaseHistoryQuestionsBySortThenText()
    {
        // Questions sort by the sort column, then by text: 91.3 (sort 1), then among sort 2 "A q"
        // (91.2) before "B q" (91.1). Only the true flag adds y, and row 0 appears only when asked
        // for.
        Assert.Equal("91.0 91.3 91.2 91.1y", Ids(T.GetCaseHistoryMeta1(91, true)));
        Assert.Equal("91.3 91.2 91.1y", Ids(T.GetCaseHistoryMeta1(91, false)));
        Assert.Equal("92.0 91.0", Ids(T.GetCaseHistoryMeta2()));
    }

    [Fact]
    public void ConsultationQuestionsAndFormulas()
    {
        // In consultations, y marks the questions with a formula: 91.3 has 'z' and 91.1 has 'x+y',
        // while 91.2 has NULL.
        Assert.Equal("91.0 91.3y 91.2 91.1y", Ids(T.GetConsultationMeta1(91, true)));
        Assert.Equal("91.3y 91.2 91.1y", Ids(T.GetConsultationMeta1(91, false)));
        Assert.Equal("92.0 91.0", Ids(T.GetConsultationMeta2()));
        var f = new T.sFText();
        Assert.True(T.GetFText(91, 1, ref f));
        Assert.Equal("91.1x+y", f.f1 + "." + f.f2 + f.formula);
        Assert.False(T.GetFText(91, 2, ref f));
    }

    [Fact]
    public void FormulaResultIds()
    {
        Assert.True(T.InFRID(91, 1));
        Assert.False(T.InFRID(91, 2));
        // Result ids come back in ascending order: 3.9, 5.1, 5.2, whatever the insert order was.
        Assert.Equal(new[] { "3.9", "5.1", "5.2" }, T.GetRID(91, 1).Cast<T.sRID>().Select(r => r.r1 + "." + r.r2));
        Assert.Empty(T.GetRID(91, 2));
    }

    [Fact]
    public void SysTabColumnTypes()
    {
        var s = new T.sSysTab();
        // Table and column match case-insensitively and come back uppercased. An unknown column
        // returns false.
        Assert.True(T.GetSysTab("t_text", "TextE", ref s));
        Assert.Equal("T_TEXT.TEXTE 231 True", s.tab + "." + s.col + " " + s.xtype + " " + s.quote);
        Assert.True(T.GetSysTab("T_Patient", "Dead", ref s));
        Assert.Equal("104 False", s.xtype + " " + s.quote);
        Assert.False(T.GetSysTab("T_Patient", "None", ref s));
    }
}
