/*
 * Loads lookup data from a SQL database into static in-memory B-tree tables and answers lookups
 * from them through static methods. The constructor stores the connection string in sqlcs and
 * fills the tables in a fixed order. Help text is merged into the text table, so it must load
 * after that table. Each loader disposes its table before refilling it, so building another CText
 * replaces the earlier contents for every caller. The getters read only the tables, except
 * GetMsgHandler, which queries the database on each call, so a CText must be constructed before
 * any getter is used.
 */
using System;
using System.Collections;

namespace CText
{

	public class CText
	{

		/// <summary>
		/// Text entries keyed by ID, upper-cased at load so lookups must upper-case too. After
		/// NewHelp, a text may carry a "^" followed by help text.
		/// </summary>
		static BTree1.Table tText = new BTree1.Table();
		/// <summary>
		/// Set by the constructor and also read at call time by GetMsgHandler, not only while
		/// loading.
		/// </summary>
		public static string sqlcs;

		public struct sFText
		{
			public short f1;
			public short f2;
			public string formula;
		}

		public struct sMeta
		{
			public short id1;
			public short id2;
			public string question;
			public bool yesno;
			public string formula;
		}

		public struct sMsgHandler
		{
			public string msg;
			public bool hashelp;
			public string help;
		}

		public struct sOption
		{
			public int opt;
			public string text;
		}

		public struct sFID
		{
			public short f1;
			public short f2;
		}

		public struct sRID
		{
			public short r1;
			public short r2;
		}

		public struct sSysTab
		{
			public string tab;
			public string col;
			public short xtype;
			public bool quote;
		}

		static BTree2.Table tOption = new BTree2.Table();
		static BTree2.Table tCasehistoryMeta = new BTree2.Table();
		static BTree2.Table tConsultationMeta = new BTree2.Table();
		/// <summary>
		/// Each node is keyed by (f1, f2) and owns a nested table of (r1, r2) pairs, so one key
		/// groups many result IDs.
		/// </summary>
		static BTree1.Table tFRID = new BTree1.Table();
		static BTree1.Table tFText = new BTree1.Table();
		public static BTree1.Table tSysTab = new BTree1.Table();

		class cText : BTree1.Data
		{

			public string id;
			public string text;

			/// <summary>
			/// Orders by id with string.Compare. That comparison is culture-sensitive, not ordinal,
			/// and its sign is kept by the cast to short.
			/// </summary>
			public override short Compare(ref BTree1.Data d)
			{
				return (short)string.Compare(id, ((cText)d).id);
			}

		}

		class cOption : BTree2.Data
		{

			public string id;
			public sOption data;

			/// <summary>
			/// Orders by id and then by opt, so all options of one id are adjacent and in ascending
			/// opt order. GetOption depends on this ordering.
			/// </summary>
			public override short Compare(ref BTree2.Data d)
			{
				short n = (short)string.Compare(id, ((cOption)d).id);
				if (n == 0)
				{
					if (data.opt > ((cOption)d).data.opt)
					{
						n = 1;
					}
					else if (data.opt < ((cOption)d).data.opt)
					{
						n = -1;
					}
				}
				return n;
			}

		}

		class cMeta : BTree2.Data
		{

			public sMeta data;
			public short sort;

			/// <summary>
			/// Orders by sort, then question, then id1 and id2. The loaders set sort to 0 for rows
			/// with id2 == 0, so those rows come first. For example, (id1 5, id2 0, Sort 3) gets
			/// sort 0 and precedes (5, 2, Sort 1).
			/// </summary>
			public override short Compare(ref BTree2.Data d)
			{
				short n;
				if (sort > ((cMeta)d).sort)
				{
					n = 1;
				}
				else if (sort < ((cMeta)d).sort)
				{
					n = -1;
				}
				else
				{
					n = (short)string.Compare(data.question, ((cMeta)d).data.question);
				}
				if (n == 0)
				{
					if (data.id1 > ((cMeta)d).data.id1)
					{
						n = 1;
					}
					else if (data.id1 < ((cMeta)d).data.id1)
					{
						n = -1;
					}
					else if (data.id2 > ((cMeta)d).data.id2)
					{
						n = 1;
					}
					else if (data.id2 < ((cMeta)d).data.id2)
					{
						n = -1;
					}
				}
				return n;
			}

		}

		class cRID : BTree2.Data
		{

			public sRID data;

			/// <summary>
			/// Orders by r1 and then r2, which is the order GetRID returns pairs in.
			/// </summary>
			public override short Compare(ref BTree2.Data d)
			{
				if (data.r1 > ((cRID)d).data.r1)
				{
					return 1;
				}
				else if (data.r1 < ((cRID)d).data.r1)
				{
					return -1;
				}
				else if (data.r2 > ((cRID)d).data.r2)
				{
					return 1;
				}
				else if (data.r2 < ((cRID)d).data.r2)
				{
					return -1;
				}
				else
				{
					return 0;
				}
			}

		}

		class cFRID : BTree1.Data
		{

			public sFID data;
			public BTree2.Table rid;

			/// <summary>
			/// Only f1 and f2 form the key. The nested rid table plays no part in ordering or
			/// matching.
			/// </summary>
			public override short Compare(ref BTree1.Data d)
			{
				if (data.f1 > ((cFRID)d).data.f1)
				{
					return 1;
				}
				else if (data.f1 < ((cFRID)d).data.f1)
				{
					return -1;
				}
				else if (data.f2 > ((cFRID)d).data.f2)
				{
					return 1;
				}
				else if (data.f2 < ((cFRID)d).data.f2)
				{
					return -1;
				}
				else
				{
					return 0;
				}
			}

			/// <summary>
			/// Gives each node its own empty rid table. Without it, a node would have no table for
			/// the result pairs.
			/// </summary>
			public cFRID()
			{
				rid = new BTree2.Table();
			}
		}

		class cFText : BTree1.Data
		{

			public sFText data;

			public override short Compare(ref BTree1.Data d)
			{
				if (data.f1 > ((cFText)d).data.f1)
				{
					return 1;
				}
				else if (data.f1 < ((cFText)d).data.f1)
				{
					return -1;
				}
				else if (data.f2 > ((cFText)d).data.f2)
				{
					return 1;
				}
				else if (data.f2 < ((cFText)d).data.f2)
				{
					return -1;
				}
				else
				{
					return 0;
				}
			}

		}

		class cSysTab : BTree1.Data
		{

			public sSysTab data;

			/// <summary>
			/// Orders by table name and then column name. Both are stored upper-cased, as GetSysTab
			/// expects.
			/// </summary>
			public override short Compare(ref BTree1.Data d)
			{
				short n = (short)string.Compare(data.tab, ((cSysTab)d).data.tab);
				if (n == 0)
				{
					n = (short)string.Compare(data.col, ((cSysTab)d).data.col);
				}
				return n;
			}

		}

		/// <summary>
		/// Passing '\0' as dblang skips the help merge. pdflang '\0' maps to column 1 in Lang2Int.
		/// </summary>
		public CText(ref string connect, char dblang = '\0', char pdflang = '\0', string pdftab = "")
		{
			sqlcs = connect;
			NewText();
			if (dblang != '\0')
				NewHelp(dblang, pdflang, pdftab);
			NewOption();
			// The meta, formula and formula-text tables load only when "medfasop" appears after
			// the first character of the lower-cased connection string. Otherwise they stay empty
			// and their getters find nothing.
			if (connect.ToLower().IndexOf("medfasop", StringComparison.Ordinal) > 0)
			{
				NewCaseHistoryMeta();
				NewConsultationMeta();
				NewFRID();
				NewFText();
			}
			NewSysTab();

		}


		void NewText()
		{
			tText.Dispose();
			var db = new ADO2NET.ADO2NET();
			db.Open(sqlcs, "SELECT [ID], [TextU] FROM [dbo].[uf_TextUserLanguage]()");
			while (db.Read())
			{
				var t = new cText();
				t.id = db.GetValueI(0).ToString().ToUpper();
				t.text = db.GetValueI(1).ToString();
				BTree1.Data dData = t;
				tText.Add(ref dData);
			}
			db.Close();
		}

		void NewHelp(char dblang, char pdflang, string pdftab)
		{
			string[] parts;
			int colblang, colplang;
			var db = new ADO2NET.ADO2NET();
			var idText = new cText();
			colblang = Lang2Int(dblang);
			colplang = Lang2Int(pdflang);
			try
			{
				// When pdftab is given, a text entry with key "§" is added, holding pdftab with
				// every "§" plus tab removed and then trimmed.
				if (pdftab.Length > 0)
				{
					var t = new cText();
					t.id = "§";
					t.text = pdftab.Replace("§" + "\t", "").Trim();
					BTree1.Data dData = t;
					tText.Add(ref dData);
				}

				db.Open(sqlcs, "SELECT * FROM [dbo].[v_Address4Help]");
				while (db.Read())
				{
					string hlp = "";
					// Each view row is matched to an existing text entry by its upper-cased first
					// column, and the entry is then modified in place and replaced.
					idText.id = db.GetValueI(0).ToString().ToUpper();
					cText t = (cText)tText.Find(idText, "=");
					// Only the part before the first '^' is kept, so the help suffix from an
					// earlier merge is dropped rather than stacked.
					parts = t.text.Split('^');
					t.text = parts[0];
					// Help is the last '^' segment of the pdf-language column, falling back to the
					// db-language column when that is empty. For example, "Title^p12" gives "p12",
					// so text "Name" becomes "Name^p12". A value without '^' yields "Name^".
					parts = db.GetValueI(colplang).ToString().Split('^');
					if (parts.Length > 1)
						hlp = parts[parts.Length - 1];
					if (hlp.Length == 0)
					{
						parts = db.GetValueI(colblang).ToString().Split('^');
						if (parts.Length > 1)
							hlp = parts[parts.Length - 1];
					}
					t.text += "^" + hlp;
					BTree1.Data dData1 = t;
					tText.Replace(ref dData1);
				}
			}
			catch (Exception ex)
			{
				// Any exception, such as a row whose ID has no text entry, ends the loop and is
				// shown in a message box. Rows handled earlier keep their change.
				Microsoft.VisualBasic.Interaction.MsgBox("Error in class cTExt in NewHelp" + "\r\n" + "ex=" + ex.Message);
			}
			finally
			{
				db.Close();
			}
		}

		/// <summary>
		/// Maps a language letter, case-insensitively, to a column index in v_Address4Help: e→1,
		/// f→2, g→3, i→4. Any other character, '\0' included, gives 1.
		/// </summary>
		int Lang2Int(char lang)
		{
			string lowerLang = lang.ToString().ToLower();
			if (lowerLang == "e")
			{
				return 1;
			}
			else if (lowerLang == "f")
			{
				return 2;
			}
			else if (lowerLang == "g")
			{
				return 3;
			}
			else if (lowerLang == "i")
			{
				return 4;
			}
			else
			{
				return 1;
			}
		}

		void NewOption()
		{
			tOption.Dispose();
			var db = new ADO2NET.ADO2NET();
			db.Open(sqlcs, "SELECT [ID], [TextU], [Option] FROM [dbo].[uf_OptionUserLanguage]()");
			while (db.Read())
			{
				var t = new cOption();
				t.id = db.GetValueI(0).ToString().ToUpper();
				t.data.text = db.GetValueI(1).ToString();
				// Option must parse as an Int32, or Convert throws and loading stops.
				t.data.opt = System.Convert.ToInt32(db.GetValueI(2).ToString());
				BTree2.Data dData = t;
				tOption.Add(ref dData);
			}
			db.Close();
		}

		void NewCaseHistoryMeta()
		{
			tCasehistoryMeta.Dispose();
			var db = new ADO2NET.ADO2NET();
			db.Open(sqlcs, "SELECT [ID1], [ID2], [QuestionU], ISNULL([Sort],0) AS [Sort], [dbo].[uf_FALSENULL]([YesNo]) AS [YesNo] FROM [dbo].[uf_CaseHistoryMetaUserLanguage]()  ORDER BY Sort, QuestionU");
			while (db.Read())
			{
				var t = new cMeta();
				t.data.id1 = System.Convert.ToInt16(db.GetValueI(0));
				t.data.id2 = System.Convert.ToInt16(db.GetValueI(1));
				t.data.question = db.GetValueI(2).ToString();
				t.data.formula = "";
				// Header rows (id2 == 0) get sort 0 whatever their Sort column holds. This keeps
				// them first in the tree order.
				if (t.data.id2 == 0)
					t.sort = 0;
				else
					t.sort = System.Convert.ToInt16(db.GetValueI(3));
				t.data.yesno = System.Convert.ToBoolean(db.GetValueI(4));
				BTree2.Data dData = t;
				tCasehistoryMeta.Add(ref dData);
			}
			db.Close();
		}

		void NewConsultationMeta()
		{
			tConsultationMeta.Dispose();
			var db = new ADO2NET.ADO2NET();
			// Unlike the case-history query, YesNo here is computed from the Formula column via
			// uf_FALSENULL. Formula is also read raw as the sixth column.
			db.Open(sqlcs, "SELECT [ID1], [ID2], [QuestionU], ISNULL([Sort],0) AS [Sort], [dbo].[uf_FALSENULL]([Formula]) AS [YesNo], [Formula] FROM [dbo].[uf_ConsultationMetaUserLanguage]() ORDER BY Sort, QuestionU");
			while (db.Read())
			{
				var t = new cMeta();
				t.data.id1 = System.Convert.ToInt16(db.GetValueI(0));
				t.data.id2 = System.Convert.ToInt16(db.GetValueI(1));
				t.data.question = db.GetValueI(2).ToString();
				if (t.data.id2 == 0)
					t.sort = 0;
				else
					t.sort = System.Convert.ToInt16(db.GetValueI(3));
				t.data.yesno = System.Convert.ToBoolean(db.GetValueI(4));
				t.data.formula = db.GetValueI(5).ToString();
				BTree2.Data dData = t;
				tConsultationMeta.Add(ref dData);
			}
			db.Close();
		}

		void NewFRID()
		{
			tFRID.Dispose();
			var db = new ADO2NET.ADO2NET();
			// t1 serves only as a reusable search key. New nodes copy its data, so later rows do
			// not alter stored keys.
			var t1 = new cFRID();
			db.Open(sqlcs, "SELECT [F1], [F2] , [R1], [R2] FROM [dbo].[uf_Formula2ID]() ORDER BY F1, F2, R1, R2");
			while (db.Read())
			{
				t1.data.f1 = System.Convert.ToInt16(db.GetValueI(0));
				t1.data.f2 = System.Convert.ToInt16(db.GetValueI(1));
				// Rows with the same (F1, F2) share one node: the first creates and adds it, and
				// later ones append their pair to its rid table.
				cFRID frid = (cFRID)tFRID.Find(t1, "=");
				if (frid is null)
				{
					frid = new cFRID();
					frid.data = t1.data;
					BTree1.Data dData1 = frid;
					tFRID.Add(ref dData1);
					// The node appended to is whatever reference Add leaves in dData1, which Add
					// receives by ref.
					frid = (cFRID)dData1;
				}
				var t2 = new cRID();
				t2.data.r1 = System.Convert.ToInt16(db.GetValueI(2));
				t2.data.r2 = System.Convert.ToInt16(db.GetValueI(3));
				BTree2.Data dData2 = t2;
				frid.rid.Add(ref dData2);
			}
			db.Close();
		}

		void NewFText()
		{
			tFText.Dispose();
			var db = new ADO2NET.ADO2NET();
			// Only rows with a non-null Formula are loaded, one formula per (ID1, ID2) key.
			db.Open(sqlcs, "SELECT [ID1], [ID2], [Formula] FROM [dbo].[uf_ConsultationMetaUserLanguage]() WHERE(NOT ([Formula] IS NULL)) ORDER BY [ID1], [ID2]");
			while (db.Read())
			{
				var t = new cFText();
				t.data.f1 = System.Convert.ToInt16(db.GetValueI(0));
				t.data.f2 = System.Convert.ToInt16(db.GetValueI(1));
				t.data.formula = db.GetValueI(2).ToString();
				BTree1.Data dData = t;
				tFText.Add(ref dData);
			}
			db.Close();
		}

		void NewSysTab()
		{
			tSysTab.Dispose();
			var db = new ADO2NET.ADO2NET();
			// Loads every table and column type returned for the pattern '%'.
			db.Open(sqlcs, "SELECT tab, col, xtype, quote FROM [dbo].[uf_TableColumnType]('%') ORDER BY tab, col");
			while (db.Read())
			{
				var t = new cSysTab();
				t.data.tab = db.GetValueI(0).ToString().ToUpper();
				t.data.col = db.GetValueI(1).ToString().ToUpper();
				t.data.xtype = System.Convert.ToInt16(db.GetValueI(2));
				t.data.quote = System.Convert.ToBoolean(db.GetValueI(3));
				BTree1.Data dData = t;
				tSysTab.Add(ref dData);
			}
			db.Close();

		}

		/// <summary>
		/// Returns "" when the id is missing, and the stored text, possibly with a "^help" suffix,
		/// when present.
		/// </summary>
		public static string GetText(string id)
		{
			var t = new cText();
			t.id = id.ToUpper();
			var d = (cText)tText.Find(t, "=");
			if (d is null)
				return "";
			else
				return d.text;
		}

		public static ArrayList GetOption(string id)
		{
			var retVal = new ArrayList();
			var t = new cOption();
			id = id.ToUpper();
			t.id = id;
			t.data.opt = 0;
			// The search key opt = 0 with ">=" positions at the first option of this id with opt ≥
			// 0. Fore then walks forward until the id changes, so options with negative opt are
			// not returned.
			var d = (cOption)tOption.Find(t, ">=");
			while (!(d is null))
			{
				if (d.id != id)
					break;
				retVal.Add(d.data);
				d = (cOption)tOption.Fore();
			}
			return retVal;
		}

		public static sMsgHandler GetMsgHandler(int id)
		{
			sMsgHandler retVal = default(sMsgHandler);
			var db = new ADO2NET.ADO2NET();
			// The int id is concatenated into the SQL text.
			db.Open(sqlcs, "SELECT MsgU, HelpU, HasHelp FROM [dbo].[uf_MsgHandlerUserLanguage]() WHERE [ID]=" + id);
			if (db.Read())
			{
				retVal.msg = db.GetValueI(0).ToString();
				retVal.help = db.GetValueI(1).ToString();
				retVal.hashelp = System.Convert.ToBoolean(db.GetValueI(2));
			}
			else
			{
				// With no matching row, the message is the id itself as text and there is no help.
				retVal.msg = id.ToString();
				retVal.help = "";
				retVal.hashelp = false;
			}
			db.Close();
			return retVal;
		}

		/// <summary>
		/// Scans the whole table in tree order. When id2 is true, rows of id1 with any id2 are
		/// returned; when false, only those with id2 &gt; 0.
		/// </summary>
		public static ArrayList GetCaseHistoryMeta1(int id1, bool id2)
		{
			var retVal = new ArrayList();
			var t = (cMeta)tCasehistoryMeta.First();
			while (!(t is null))
			{
				if (t.data.id1 == id1)
				{
					if (id2 || t.data.id2 > 0)
					{
						retVal.Add(t.data);
					}
				}
				t = (cMeta)tCasehistoryMeta.Fore();
			}
			return retVal;
		}

		/// <summary>
		/// Returns the rows with id2 == 0 for every id1, in tree order.
		/// </summary>
		public static ArrayList GetCaseHistoryMeta2()
		{
			var retVal = new ArrayList();
			var t = (cMeta)tCasehistoryMeta.First();
			while (!(t is null))
			{
				if (t.data.id2 == 0)
				{
					retVal.Add(t.data);
				}
				t = (cMeta)tCasehistoryMeta.Fore();
			}
			return retVal;
		}

		/// <summary>
		/// Same selection rule as GetCaseHistoryMeta1, applied to the consultation table.
		/// </summary>
		public static ArrayList GetConsultationMeta1(int id1, bool id2)
		{
			var retVal = new ArrayList();
			var t = (cMeta)tConsultationMeta.First();
			while (!(t is null))
			{
				if (t.data.id1 == id1)
				{
					if (id2 || t.data.id2 > 0)
					{
						retVal.Add(t.data);
					}
				}
				t = (cMeta)tConsultationMeta.Fore();
			}
			return retVal;
		}

		/// <summary>
		/// Same as GetCaseHistoryMeta2, applied to the consultation table.
		/// </summary>
		public static ArrayList GetConsultationMeta2()
		{
			var retVal = new ArrayList();
			var t = (cMeta)tConsultationMeta.First();
			while (!(t is null))
			{
				if (t.data.id2 == 0)
				{
					retVal.Add(t.data);
				}
				t = (cMeta)tConsultationMeta.Fore();
			}
			return retVal;
		}

		public static bool InFRID(int f1, int f2)
		{
			var t = new cFRID();
			// checked casts throw OverflowException when f1 or f2 lie outside the short range.
			t.data.f1 = checked((short)f1);
			t.data.f2 = checked((short)f2);
			return !(tFRID.Find(t, "=") is null);
		}

		/// <summary>
		/// Returns an empty list when the key is absent; otherwise the pairs in ascending (r1, r2)
		/// order.
		/// </summary>
		public static ArrayList GetRID(int f1, int f2)
		{
			var retVal = new ArrayList();
			var t = new cFRID();
			t.data.f1 = checked((short)f1);
			t.data.f2 = checked((short)f2);
			var t1 = (cFRID)tFRID.Find(t, "=");
			if (!(t1 is null))
			{
				var t2 = (cRID)t1.rid.First();
				while (!(t2 is null))
				{
					retVal.Add(t2.data);
					t2 = (cRID)t1.rid.Fore();
				}
			}
			return retVal;
		}

		public static bool GetFText(int f1, int f2, ref sFText data)
		{
			var t = new cFText();
			t.data.f1 = checked((short)f1);
			t.data.f2 = checked((short)f2);
			var d = (cFText)tFText.Find(t, "=");
			// On a miss, data is left unchanged and false is returned.
			if (d is null)
			{
				return false;
			}
			else
			{
				data = d.data;
				return true;
			}
		}

		public static bool GetSysTab(string tab, string col, ref sSysTab data)
		{
			var t = new cSysTab();
			// Upper-casing matches the keys stored by NewSysTab, so the lookup ignores the
			// caller's letter case.
			t.data.tab = tab.ToUpper();
			t.data.col = col.ToUpper();
			var d = (cSysTab)tSysTab.Find(t, "=");
			if (d is null)
				return false;
			else
			{
				data = d.data;
				return true;
			}
		}

	}
}
