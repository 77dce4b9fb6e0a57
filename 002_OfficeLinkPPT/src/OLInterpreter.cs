/*
 * Compiles expression trees into a flat list of stack-machine instructions and runs them to drive
 * Excel and PowerPoint from a small script language. Callers build NodeData trees with MakeNode
 * and MakeExpr, turn them into CodeData with GenExpr, GenCode, NewLabel and MakeFuncCode, then
 * call DefineLabel once to turn label numbers into code positions before Execute. Execute walks
 * CodeTable with PPtr and keeps operands as OLData on StackTable. Variables are shared OLData
 * entries in IdTable that ID values point to. Built-in functions pop their arguments and call the
 * MyExcel or MyPowerPoint wrapper or show a message box. Errors go to MyLib.Debug.WriteLine, and
 * most errors found by Execute itself end the run.
 */
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Office.Core;
using OfficeLinkVB;
using OfficeLinkPPT;
using System;
using System.Collections;
using System.Collections.Generic;
using Excel = Microsoft.Office.Interop.Excel;
//--------------------------------------------------------------------------
// OLInterpreter.cs
//--------------------------------------------------------------------------
class OLInterpreter
{
	/// <summary>
	/// One MyExcel shared by every OLInterpreter instance, so an opened workbook stays reachable by
	/// later runs and by other instances, and the finalizer of any instance can quit it.
	/// </summary>
	static MyExcel Xls = new MyExcel();

	//----------------------------------------------
	// クラス定義
	//----------------------------------------------
	public class NodeData	
	{
		/// <summary>
		/// Expression tree node: left and right are operand subtrees, and either may be null
		/// because GenExpr skips a null one. type is a token such as NUMBER, STRING or ID, or an
		/// operator code such as ADD. val holds the literal, or for ID the variable's OLData from
		/// IdTable.
		/// </summary>
		public NodeData left = null;
		public NodeData right = null;
		public int type;
		public object val;
	}

	/// <summary>
	/// Doubly linked list cell holding one argument expression; last and next point to the
	/// neighbouring cells.
	/// </summary>
	public class ParamData
	{
		public ParamData last = null;
		public ParamData next = null;
		public NodeData expr = null;
	}

	/// <summary>
	/// One instruction. code is PUSH, POP, LBL, JMP, JPF, CALC or FUNC, and val is its operand: the
	/// OLData to push, the OLData to store into for POP, the operator code for CALC, and a label
	/// number for LBL. For JMP and JPF it is a label number until DefineLabel rewrites it to a
	/// CodeTable index. For FUNC it is an OLData carrying the function id and the argument count.
	/// </summary>
	public class CodeData
	{
		public int code;
		public Object val = null;
	}

	/// <summary>
	/// Run-time value. type 0 means a variable never assigned. NUMBER holds a decimal, or a bool
	/// for the results of comparisons, &amp;&amp; and ||. STRING holds a string. ID holds another
	/// OLData, the variable's IdTable entry, which every operation follows one level to reach the
	/// value.
	/// </summary>
	public class OLData
	{
		public int type;
		public Object val = null;
	}
	//----------------------------------------------

	ArrayList CodeTable = new ArrayList();	// 中間コード
	/// <summary>
	/// Every node made by MakeNode is added here; ClearNodeTable and InitAllTable empty it.
	/// </summary>
	ArrayList NodeTable = new ArrayList();	// ノードテーブル
	/// <summary>
	/// Operand stack of OLData shared by Execute and the func_ helpers; a binary operator pops its
	/// right operand first, then its left.
	/// </summary>
	Stack  StackTable = new Stack();	// 実行時スタック
	/// <summary>
	/// Maps a variable name to its single OLData, so every ID node and every POP naming the same
	/// variable work on one object; keys compare case-sensitively.
	/// </summary>
	Hashtable IdTable = new Hashtable();	// 識別子テーブル
	/// <summary>
	/// Indexed by label number from NewLabel. After DefineLabel each entry holds the CodeTable
	/// index of that label's LBL instruction, or 0 for a label never placed.
	/// </summary>
	ArrayList LabelTable = new ArrayList();	// ラベルテーブル
	/// <summary>
	/// Index of the instruction being executed; Execute resets it to 0 and increments it after
	/// every instruction, jumps included.
	/// </summary>
	int PPtr=0;				// プログラムポインタ

    /// <summary>
    /// PowerPoint wrapper built from the host application; Replace, SetPictureFile and
    /// SetExcelObject act through it.
    /// </summary>
    MyPowerPoint Ppt = new MyPowerPoint(Globals.ThisAddIn.Application);
    /// <summary>
    /// Gives access to the debug message window that every error report in this class is written
    /// to.
    /// </summary>
    protected OfficeLinkPPT.MyCSLib MyLib = new OfficeLinkPPT.MyCSLib();

    //----------------------------------------------
    // 中間コード
    //----------------------------------------------
    // 演算子
    public const int ADD=43;
    /// <summary>
    /// These operator codes, with ADD above, equal the character codes of their symbols: '+', '-',
    /// '*', '/', '=' for ASGN and '@' for EXL, just as NOT to EXOR are written as character
    /// literals. They serve as NodeData.type and as the CALC operand.
    /// </summary>
    public const int SUB=45;
    public const int MUL=42;
    public const int DIV=47;
    public const int ASGN=61;
    public const int EXL=64;
    public const int NOT='!';
    public const int AND='&';
    public const int OR='|';
    public const int EXOR='^';

    // トークン
    public const int YYERRTOK=256;	//  error token
    /// <summary>
    /// Token codes start above 255, so they do not clash with the operator codes above. MINUS is
    /// unary minus, kept apart from SUB, and ANDAND and OROR are the logical &amp;&amp; and ||.
    /// </summary>
    public const int ID=257;	
    public const int FUNCID=258;	
    public const int IF=259;	
    public const int ELSE=260;	
    public const int WHILE=261;	
    public const int EQ=262;	
    public const int GT=263;	
    public const int GE=264;	
    public const int LT=265;	
    public const int LE=266;	
    public const int NTE=267;	
    public const int STRING=268;	
    public const int NUMBER=269;	
    public const int MINUS=270;	
    public const int ANDAND=271;	
    public const int OROR=272;	
    //----------------------------------------------
    // 機械語命令
    public const int PUSH=1000;	// データ（即値，変数）
    /// <summary>
    /// Stores the popped value into the OLData given as operand.
    /// </summary>
    public const int POP=1001;	// 
    /// <summary>
    /// Marks a jump target and does nothing when executed.
    /// </summary>
    public const int LBL=1002;	// ラベル
    public const int JMP=1003;	// 無条件ジャンプ
    /// <summary>
    /// Jumps only when the popped condition is a NUMBER whose val is false or 0. Any other type
    /// falls through without jumping.
    /// </summary>
    public const int JPF=1004;	// 条件付ジャンプ
    /// <summary>
    /// Applies the operator whose code is the operand to values popped from the stack.
    /// </summary>
    public const int CALC=1005;	// 演算（DO_*）  

    /// <summary>
    /// Calls a built-in function; the operand is the OLData built by MakeFuncCode.
    /// </summary>
    public const int FUNC=1006;	// 組込関数

    //----------------------------------------------
    // 組込関数
    public const int FUNC_OPEN_EXCEL = 1;
    /// <summary>
    /// Ids of the built-in functions, matched in Execute's FUNC case; any other id logs "Undefined
    /// function." and stops the run.
    /// </summary>
    public const int FUNC_CLOSE_EXCEL = 2;
    public const int FUNC_SELECT_SHEET = 3;
    public const int FUNC_REPLACE = 4;
    public const int FUNC_SET_EXCEL_OBJECT = 5;
    public const int FUNC_SET_PICTURE_FILE = 6;
    public const int FUNC_PRINT = 7;
    public const int FUNC_INPUT = 8;

    /// <summary>
    /// These two ids, and FUNC_INPUT, are accepted by Execute but do nothing. Their arguments
    /// stay on the stack.
    /// </summary>
    public const int FUNC_SELECT_SLIDE = 9;
    public const int FUNC_SELECT_VIEW_TYPE = 10;

    //----------------------------------------------
    // 制御メソッド
    //----------------------------------------------

    //-------------------------------------------------
    // デストラクタ
    //-------------------------------------------------
    ~OLInterpreter()
    {
        // Runs on the finalizer thread when the instance is collected, unless CloseOffice
        // suppressed it, and quits the Excel held by the shared Xls.
        if(Xls.EXL!=null) Xls.Quit();
    }

    //-------------------------------------------------
    // 各種テーブルの初期化
    //-------------------------------------------------
    public void InitAllTable()
    {
        // Resets code, nodes and stack for a new script. IdTable and LabelTable are left as they
        // are, so variables and label numbers carry over.
        CodeTable.Clear();
        NodeTable.Clear();
        StackTable.Clear();
    }

    //-------------------------------------------------
    // Excel終了処理
    //-------------------------------------------------
    public void CloseOffice()
    {
        if(Xls.EXL!=null) Xls.Quit();
        // Excel is quit here, so the finalizer is not left to quit the Excel of a later run.
        GC.SuppressFinalize(this);
    }

    //----------------------------------------------
    // 組み込み関数
    //----------------------------------------------
    public void MakeFuncCode(object funcId,int paramNum)
    {
        // Emits a FUNC instruction whose OLData packs the function id in type and the argument
        // count in val. The arguments must already be on the stack in call order, because each
        // func_ helper pops exactly that many. funcId must be a boxed int, or the unboxing cast
        // throws.
        OLData ol = new OLData();
        ol.type = (int)funcId;
        ol.val = paramNum; 
        GenCode(FUNC,ol);

        return;
    }

    //----------------------------------------------
    // 機械語命令のジェネレータ
    //----------------------------------------------
    // ラベルの発行
    public int NewLabel()
    {
        // Reserves a label number, the index of a new slot holding 0, which DefineLabel fills in.
        // Example: with two labels already issued, this returns 2.
        LabelTable.Add(0);
        return LabelTable.Count-1;
    }
    // ラベルテーブルの編集
    public void DefineLabel()
    {
        // Must run once, after all code is generated and before Execute; a second run would read
        // the code indexes in JMP and JPF as label numbers. Example: LBL 1 at CodeTable index 7
        // sets LabelTable[1] to 7, and JMP 1 becomes JMP 7. Execute then sets PPtr to 7, and its
        // PPtr++ continues at 8, just after the label.
        if(CodeTable==null) return;

        CodeData cd;
        // LBLコードを検索し，ラベルテーブルを更新
        for(int i=0;i<CodeTable.Count;i++)
        {
            cd = (CodeData)CodeTable[i];
            if(cd.code==LBL)
            {
                // A label placed more than once keeps the index of its last LBL.
                LabelTable[(int)cd.val] = i;
            }
        }
        // ジャンプ命令の編集
        for(int i=0;i<CodeTable.Count;i++)
        {
            cd = (CodeData)CodeTable[i];
            if(cd.code==JMP || cd.code==JPF)
            {
                cd.val = LabelTable[(int)cd.val];
            }
        }

        return ;
    }

    // 演算ノードの作成（二項）
    public NodeData MakeExpr(int type,Object left,Object right)
    {
        // Builds an operator node. left and right must be NodeData or null, since the casts throw
        // on anything else. A unary operator such as MINUS or NOT can use one child alone, because
        // GenExpr skips a null child.
        NodeData node = MakeNode(type,null);
        node.left =(NodeData)left;
        node.right=(NodeData)right;
        return node;
    }
    //---------------------------------------------
    // 演算式のコード生成
    //---------------------------------------------
    public void GenExpr(Object node)
    {
        // Emits code in post-order: the left subtree, then the right, then the node itself, which
        // gives the operand order CALC expects, with the right operand on top. Example: a + 2 * 3
        // gives PUSH a, PUSH 2, PUSH 3, CALC MUL, CALC ADD. At run time MUL pops 3 then 2 and
        // pushes 6, and ADD pops 6 then a.
        NodeData node1 = (NodeData)node;
        OLData ol = new OLData();

        if(node1==null) return ;

        if(node1.left!=null)  GenExpr(node1.left);
        if(node1.right!=null) GenExpr(node1.right);

        switch(node1.type)
        {
            case NUMBER:
                ol.type = NUMBER;
                // Pushes the OLData stored in the node rather than a new copy, so each
                // evaluation of this expression pushes the same object.
                ol.val = node1.val;
                GenCode(PUSH,ol);
                break;

            case STRING:
                ol.type  = STRING;
                ol.val = node1.val;
                GenCode(PUSH,ol);
                break;

            case ID:	
                // Pushes a reference to the variable's IdTable entry, not its value, so the value
                // is read when the code runs, and each later evaluation sees the latest
                // assignment.
                ol.type = ID;
                ol.val  = node1.val;
                GenCode(PUSH,ol);
                break;

            // Any other node type is taken as an operator and emitted as CALC with that type;
            // Execute treats a type it does not handle as a no-op.
            default:
                GenCode(CALC,node1.type);
                break;
        }

        return ;
    }
    //---------------------------------------------
    // 識別子ノードへの参照
    //---------------------------------------------
    public OLData GetIdTable(Object obj)
    {
        OLData ol;

        // Returns the one OLData for a name, creating it as unassigned (type 0) on first use, with
        // the same lookup MakeNode does for ID. Two calls with one name give the same object. A
        // non-string obj makes the cast throw.
        if(!IdTable.ContainsKey((string)obj))
        {
            ol = new OLData();
            ol.type = 0;
            IdTable.Add((string)obj,ol);
        }
        ol =(OLData)IdTable[(string)obj];
        return ol;
    }
    //---------------------------------------------
    // ノードの作成
    //---------------------------------------------
    public NodeData MakeNode(int type,Object obj)
    {
        // Creates a leaf node and registers it in NodeTable; MakeExpr sets the children
        // afterwards.
        NodeData node = new NodeData();

        node.type = type;
        switch(type)
        {
            case STRING:
                // obj must be a string or null; any other type makes the cast throw.
                node.val = (string)obj;
                break;

            case ID:
                // An ID node holds the shared IdTable entry itself, so all nodes naming one
                // variable point to the same OLData.
                if(!IdTable.ContainsKey((string)obj))
                {
                    OLData ol = new OLData();
                    ol.type = 0;
                    IdTable.Add((string)obj,ol);
                }
                node.val = IdTable[(string)obj];
                break;

            case NUMBER:
                // Stored as given; the arithmetic in Execute unboxes it as decimal, so a NUMBER
                // literal has to be a boxed decimal.
                node.val = obj;
                break;

            default:
                // Operator nodes keep obj too, though GenExpr uses only their type.
                node.val = obj;
                break;
        }
        node.left=null;
        node.right=null;

        NodeTable.Add(node);
        return node;
    }

    public void ClearNodeTable()
    {
        NodeTable.Clear();
    }

    //---------------------------------------------
    // コードの生成
    //---------------------------------------------
    public void GenCode(Object op_code,Object val)
    {
        // Appends one instruction; op_code must be a boxed int. DefineLabel records label
        // positions as CodeTable indexes, so instructions must keep their places once labels are
        // resolved.
        CodeData cd = new CodeData();
        cd.code = (int)op_code;
        cd.val  = val;
        CodeTable.Add(cd);
    }

    //---------------------------------------------
    // コードテーブルのクリア
    //---------------------------------------------
    public void ClearCodeTable()
    {
        CodeTable.Clear();
    }

    //----------------------------------------------
    // 中間コードの実行
    //----------------------------------------------
    public void Execute(bool ViewFlag)
    {
        CodeData cd;

        int code,type;
        OLData dmy = null;
        OLData work = null;
        OLData work2;
        OLData tgt = null;

        // Each run starts from the first instruction. The stack is not cleared here, so values
        // left by an earlier run that stopped early stay below.
        PPtr=0;

        // The loop ends when PPtr passes the last instruction; an error inside ends it early
        // through a return.
        while(PPtr < CodeTable.Count)
        {
            cd = (CodeData)CodeTable[PPtr];
            code = cd.code;

            switch(code)
            {
                // データのプッシュ
                case PUSH:
                    StackTable.Push(cd.val);
                    break;

                // データのポップ
                case POP:
                    // When cd.val is an IdTable entry, every ID node naming that variable sees the
                    // new type and value.
                    tgt = (OLData)cd.val;
                    // Copies the value instead of the reference, so later changes to the popped
                    // object, or to the variable it names, do not reach the target.
                    dmy = (OLData)StackTable.Pop();
                    if(dmy.type==ID) dmy = (OLData)dmy.val;
                    tgt.type = dmy.type;
                    tgt.val  = dmy.val;
                    break;

                // 演算の実行
                case CALC:
                    // Every binary case pops the right operand into work and then the left into
                    // dmy, so dmy op work is left op right. An ID on either side is followed once
                    // to its variable. Example: 10 - 3 pushes 10, then 3; SUB pops 3 into work and
                    // 10 into dmy, and pushes 7.
                    type=(int)cd.val;
                    switch(type)
                    {
                        // 論理積
                        case ANDAND:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID)  dmy  = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                // Both sides are evaluated before this point, so there is no
                                // short-circuit. A comparison's bool is taken as it is, and a
                                // number counts as true unless it is 0.
                                work2.val  = Convert.ToBoolean(dmy.val) && Convert.ToBoolean(work.val);
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (&&)");
                                return ;
                            }
                            break;

                        // 論理和
                        case OROR:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID)  dmy  = (OLData)dmy.val;
                            // Same rules as &&: there is no short-circuit, and the result is a
                            // bool.
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = Convert.ToBoolean(dmy.val) || Convert.ToBoolean(work.val);
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (||)");
                                return ;
                            }
                            break;

                        // ビット積
                        case AND:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID)  dmy  = (OLData)dmy.val;
                            // Example: 6.7 & 3 truncates 6.7 to 6 and gives 2.
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                // Computes on the whole values and gives a decimal, like every number.
                                work2.val  = (decimal)((long)(decimal)dmy.val & (long)(decimal)work.val);
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (&)");
                                return ;
                            }
                            break;
                        
                        // ビット和
                        case OR:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID)  dmy  = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                // Example: 6 | 3 gives 7; fractions are dropped first, as for &.
                                work2.val  = (decimal)((long)(decimal)dmy.val | (long)(decimal)work.val);
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (|)");
                                return ;
                            }
                            break;
                        
                        // 排他的論理和
                        case EXOR:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID)  dmy  = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                // Example: 6 ^ 3 gives 5; fractions are dropped first, as for &.
                                work2.val  = (decimal)((long)(decimal)dmy.val ^ (long)(decimal)work.val);
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (^)");
                                return ;
                            }
                            break;

                        // 等号
                        case EQ:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID)  dmy  = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                // A comparison's bool counts as 1 or 0, so two comparisons can
                                // be compared.
                                work2.val  = Convert.ToDecimal(dmy.val) == Convert.ToDecimal(work.val);
                                StackTable.Push(work2);
                            }
                            else if((dmy.type==STRING || work.type==STRING) && dmy.type!=0 && work.type!=0)
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = dmy.val.ToString() == work.val.ToString();
                                StackTable.Push(work2);
                            }
                            else
                            {
                                MyLib.Debug.WriteLine("Type error (==)");
                                return ;
                            }
                        break;
                        
                        // 大なりイコール
                        case GE:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val >= (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (>=)");
                                return ;
                            }
                        break;

                        // 大なり
                        case GT:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val > (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (>)");
                                return ;
                            }
                            break;
                        
                        // 小なりイコール
                        case LE:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val <= (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (<=)");
                                return ;
                            }
                            break;
                        
                        // 小なり
                        case LT:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val < (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (<)");
                                return ;
                            }
                            break;
                        
                        // 等号でない
                        case NTE:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = Convert.ToDecimal(dmy.val) != Convert.ToDecimal(work.val);
                                StackTable.Push(work2);
                            }
                            else if((dmy.type==STRING || work.type==STRING) && dmy.type!=0 && work.type!=0)
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = dmy.val.ToString() != work.val.ToString();
                                StackTable.Push(work2);
                            }
                            else
                            {
                                MyLib.Debug.WriteLine("Type error (!=)");
                                return ;
                            }
                            break;

                        // 加算
                        case ADD:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val + (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else if((dmy.type==STRING || work.type==STRING) && dmy.type!=0 && work.type!=0)
                            {
                                work2 = new OLData();
                                work2.type = STRING;
                                work2.val  = dmy.val.ToString() + work.val.ToString();
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (+)");
                                return ;
                            }
                            break;
                        
                        // 減算
                        case SUB:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val - (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (-)");
                                return ;
                            }
                            break;

                        // 乗算
                        case MUL:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val  = (decimal)dmy.val * (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (*)");
                                return ;
                            }
                            break;

                        // 除算
                        case DIV:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if((dmy.type==NUMBER && work.type==NUMBER))
                            {
                                // A zero divisor stops the script, as a type error does.
                                if((decimal)work.val == 0)
                                {
                                    MyLib.Debug.WriteLine("Divide by zero (/)");
                                    return ;
                                }
                                work2 = new OLData();
                                work2.type = NUMBER;
                                // Decimal division keeps the fraction: 7 / 2 gives 3.5.
                                work2.val  = (decimal)dmy.val / (decimal)work.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (/)");
                                return ;
                            }
                            break;
                        
                        // 単項マイナス
                        case MINUS:
                            // Unary, so only one value is popped.
                            dmy  = (OLData)StackTable.Pop();
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if(dmy.type==NUMBER)
                            {
                                // Pushes a new value, so a variable or a literal keeps its own.
                                work2 = new OLData();
                                work2.type = NUMBER;
                                work2.val = -1*(decimal)dmy.val;
                                StackTable.Push(work2);
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (-)");
                                return ;
                            }
                            break;

                        // 代入
                        case ASGN:
                            work = (OLData)StackTable.Pop();
                            dmy  = (OLData)StackTable.Pop();
                            if(work.type==ID) work = (OLData)work.val;
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            // Left side is a cell address string such as "B3". The value is
                            // written as text, the assignment pushes nothing, and a script
                            // variable is never changed by it. A variable never set is no value.
                            if(dmy.type==STRING && work.type!=0)
                            {
                                Excel.Range xRange = Xls.Range(dmy.val.ToString());
                                // An address Xls cannot resolve is logged, but execution goes on
                                // with the next instruction, unlike a type error.
                                if (xRange == null)
                                {
                                    MyLib.Debug.WriteLine("Range error ("+dmy.val.ToString()+")");
                                }
                                else
                                {
                                    xRange.Value2 = work.val.ToString();
                                }
                            }
                            else 
                            {
                                MyLib.Debug.WriteLine("Type error (=)");
                                return ;
                            }
                            break;
                        
                        // 変数の値をセルに挿入
                        case EXL:
                            // Pops a cell address and pushes the cell's contents as a value.
                            dmy  = (OLData)StackTable.Pop();
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if(dmy.type==STRING)
                            {
                                Excel.Range xRange = Xls.Range(dmy.val.ToString());
                                // The cell's value goes into a new OLData, so the address, which
                                // may be a variable or a literal, stays as it was.
                                work2 = new OLData();
                                // A bad address still pushes an empty STRING, so the stack stays
                                // balanced and the run continues.
                                if (xRange == null)
                                {
                                    MyLib.Debug.WriteLine("Range error (" + dmy.val.ToString() + ")");
                                    work2.type = STRING;
                                    work2.val = "";
                                }
                                else
                                {
                                    // Uses the cell's displayed text, so its number format
                                    // applies; text that Decimal.TryParse accepts in the current
                                    // culture becomes a NUMBER. Example: a cell showing 12.5
                                    // pushes the NUMBER 12.5, and one showing abc pushes the
                                    // STRING "abc".
                                    string rangeValue = xRange.Text.ToString();
                                    decimal chkDecimal;
                                    if(Decimal.TryParse(rangeValue, out chkDecimal))
                                    {
                                        work2.type = NUMBER;
                                        work2.val = chkDecimal;
                                    }else{
                                        work2.type = STRING;
                                        work2.val  = rangeValue;
                                    }
                                }
                                StackTable.Push(work2);
                            }
                            else
                            {
                                MyLib.Debug.WriteLine("Type error (@)");
                                return ;
                            }
                            break;
                            
                        // 否定
                        case NOT:
                            dmy  = (OLData)StackTable.Pop();
                            if(dmy.type==ID) dmy = (OLData)dmy.val;
                            if(dmy.type==NUMBER)
                            {
                                // A comparison's truth value gives its opposite; a number gives the
                                // number 1 for 0 and 0 otherwise. Either goes into a new OLData.
                                work2 = new OLData();
                                work2.type = NUMBER;
                                if(dmy.val is bool) work2.val = !(bool)dmy.val;
                                else work2.val = (decimal)dmy.val==0 ? 1m : 0m;
                                StackTable.Push(work2);
                            }
                            else
                            {
                                MyLib.Debug.WriteLine("Type error (!)");
                                return ;
                            }
                            break;

                        // 未定義命令
                        default:
                            // An operator code not listed here does nothing: it pops and pushes
                            // nothing.
                            break;
                    }
                    break;

                case JMP:
                    // After DefineLabel, cd.val is the code index of the target LBL; the PPtr++ at
                    // the end of the loop moves past it.
                    PPtr = (int)cd.val;
                    break;

                case JPF:
                    // The condition is always popped, whether or not the jump is taken.
                    dmy = (OLData)StackTable.Pop();
                    if(dmy.type==ID) dmy = (OLData)dmy.val;
                    if(dmy.type==NUMBER)
                    {
                        // A comparison's false, or the number 0, jumps.
                        if(!Convert.ToBoolean(dmy.val)) 
                        {
                            PPtr=(int)cd.val;
                        }
                    }
                    break;


                case FUNC:
                    // Unpacks the OLData built by MakeFuncCode: type is the function id and val
                    // the argument count.
                    OLData FuncType = (OLData)cd.val;
                    int ParamNum;
                    int FuncId;

                    ParamNum = (int)FuncType.val;
                    FuncId = FuncType.type;

                    switch(FuncId)
                    {
                        case FUNC_OPEN_EXCEL:
                            // ViewFlag reaches only OpenExcel, which passes it to Xls.Open.
                            func_OpenExcel(ParamNum,ViewFlag);
                            break;

                        case FUNC_CLOSE_EXCEL:
                            func_CloseExcel(ParamNum);
                            break;

                        case FUNC_SELECT_SHEET:
                            func_SelectSheet(ParamNum);
                            break;

                        case FUNC_REPLACE:
                            func_Replace(ParamNum);
                            break;

                        case FUNC_SET_EXCEL_OBJECT:
                            func_SetExcelObject(ParamNum);
                            break;

                        case FUNC_SET_PICTURE_FILE:
                            func_SetPictureFile(ParamNum);
                            break;

                        case FUNC_PRINT:
                            func_Print(ParamNum);
                        break;

                        case FUNC_INPUT:
                        break;

                        case FUNC_SELECT_SLIDE:
                        break;

                        case FUNC_SELECT_VIEW_TYPE:
                        break;

                        default:
                            // An unknown id stops the run, and its arguments are left on the
                            // stack.
                            MyLib.Debug.WriteLine("Undefined function.");
                            return;
                    }

                    break;

                default:
                    break;
            }
            // Runs after every instruction, taken jumps included, which is why a jump target is
            // the LBL position and not the instruction after it.
            PPtr++;
        }

        return ;
    }

    /// <summary>
    /// Expects exactly one STRING argument and asks Xls to open it; a null result from Xls.Open is
    /// logged as file not found. Wrong argument counts or types are logged without stopping
    /// Execute. The bool result stays false, and Execute ignores it.
    /// </summary>
    private bool func_OpenExcel(int num,bool ViewFlag)
    {
        string arg;
        bool   ret = false;
        OLData[] param = new OLData[num];

        try
        {
            // Arguments are popped last to first, so param[0] is the first argument in call order,
            // and an ID is followed to its variable's value. Example: with two arguments pushed as
            // "A" then "B", "B" lands in param[1] and "A" in param[0]. Every helper below pops its
            // arguments this way.
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }
            switch(num)
            {
                case 1:
                    OLData arg1 = param[0];
                    if(arg1.type != STRING)
                    {
                        MyLib.Debug.WriteLine( "Invalid parameter 'OpenExcel()'" + arg1.val.ToString() );
                        break;
                    }
                    arg = (string)arg1.val; 
                    if(Xls.Open(arg,ViewFlag)==null)
                    {
                        MyLib.Debug.WriteLine("File not found ("+arg+")");
                    }
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'OpenExcel()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
            // Any exception, including one from Xls.Open, is logged and the run continues.
            MyLib.Debug.WriteLine("Execute error. 'OpenExcel()'");
        }
        
        return ret;
    }

    /// <summary>
    /// Takes no arguments; any that are passed are still popped, then reported. An exception from
    /// Xls.Close is caught without a message.
    /// </summary>
    private bool func_CloseExcel(int num)
    {
        bool ret = false;
        OLData[] param = new OLData[num];

        try
        {
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }
            switch(num)
            {
                case 0:
                    Xls.Close();
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'CloseExcel()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
        }
        return ret;
    }
    
    // シートの指定
    private bool func_SelectSheet(int num)
    {
        // Expects one argument, passed to Xls.WorkSheet as its raw val, so a number arrives as a
        // decimal, not as text. This is the one helper whose result can be true, though Execute
        // ignores it.
        OLData arg1;
        bool ret=false;
        OLData[] param = new OLData[num];

        try
        {
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }

            // Checked only after the arguments are popped, so the stack stays balanced when no
            // workbook is open. A null Xls.EXL throws here, and the catch reports it.
            if( Xls.EXL.ActiveWorkbook == null )
            {
                return ret;
            }

            switch(num)
            {
                case 1:
                    arg1 = param[0];
                    ret = Xls.WorkSheet(arg1.val);
                    if(!ret)
                    {
                        MyLib.Debug.WriteLine("Sheet not found. (" + arg1.val + ")");
                    }
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'SelectSheet()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
            MyLib.Debug.WriteLine("Execute error. 'SelectSheet()'");
        }
        return ret;
    }
    // 文字列の置換
    private bool func_Replace(int num)
    {
        // Expects two arguments and passes the text of both, in call order, to Ppt.Replace, so
        // numbers work as well as strings. An exception is caught without a message.
        OLData arg1,arg2;
        bool ret = false;
        OLData[] param = new OLData[num];

        try
        {
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }
            // Replace changes slide text only, so it needs no workbook.
            switch(num)
            {
                case 2:
                    arg1 = param[0];
                    arg2 = param[1];
                    Ppt.Replace(arg1.val.ToString(),arg2.val.ToString());
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'Replace()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
        }
        return ret;
    }
    //----------------------------------------------
    // PowerPointにExcelグラフ(png)を挿入
    //----------------------------------------------
    private bool func_SetPictureFile(int num)
    {
        // Expects two STRING arguments, passed to Ppt.SetPicture in call order, and logs a false
        // result. A non-string argument makes the cast throw, and that exception is caught without
        // a message.
        OLData arg1,arg2;
        bool ret = false;
        OLData[] param = new OLData[num];

        try
        {
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }
            switch(num)
            {
                case 2:
                    arg1 = param[0];
                    arg2 = param[1];
                    if(!Ppt.SetPicture((string)arg1.val,(string)arg2.val))
                    {
                        MyLib.Debug.WriteLine("Execute error. 'SetPictureFile()'");
                    }
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'SetPictureFile()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
        }
        return ret;
    }
    //----------------------------------------------
    // PowerPointにExcelグラフを挿入
    //----------------------------------------------
    private bool func_SetExcelObject(int num)
    {
        // Expects two STRING arguments. The second names the object Xls.CopyObject copies, and
        // only after that succeeds is the first passed to Ppt.SetObject. Arguments are popped
        // before the workbook check, so the stack stays balanced; a null Xls.EXL throws there, and
        // the catch reports it.
        OLData arg1,arg2;
        bool ret = false;
        OLData[] param = new OLData[num];

        try
        {
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }
            if( Xls.EXL.ActiveWorkbook == null )
            {
                return ret;
            }
            switch(num)
            {
                case 2:
                    arg1 = param[0];
                    arg2 = param[1];
                    if(Xls.CopyObject((string)arg2.val))
                    {
                        if(!Ppt.SetObject((string)arg1.val))
                        {
                            MyLib.Debug.WriteLine("Execute error. 'SetExcelObject()'");
                        }
                    }
                    else
                    {
                        MyLib.Debug.WriteLine("Excel Object not found. (" + arg2.val.ToString() + ")");
                    }
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'SetExcelObject()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
            MyLib.Debug.WriteLine("Execute error. 'SetExcelObject()'");
        }
        return ret;
    }
    //----------------------------------------------
    // メッセージ表示関数
    //----------------------------------------------
    private bool func_Print(int num)
    {
        // One argument shows its text in a message box, and a second becomes the box's caption.
        // The box is modal, so Execute waits until it is closed.
        OLData arg1,arg2;
        bool ret = false;
        OLData[] param = new OLData[num];

        try
        {
            for(int i=num-1;i>=0;i--)
            {	
                param[i] = (OLData)StackTable.Pop();
                if(param[i].type==ID) param[i] = (OLData)param[i].val; 
            }
            switch(num)
            {
                case 1:
                    arg1 = param[0];
                    System.Windows.Forms.MessageBox.Show(arg1.val.ToString());
                    break;

                case 2:
                    arg1 = param[0];
                    arg2 = param[1];
                    System.Windows.Forms.MessageBox.Show(arg1.val.ToString(),arg2.val.ToString());
                    break;

                default:
                    MyLib.Debug.WriteLine( "Invalid parameter 'Print()'" );
                    break;
            }
        }
        catch(Exception e1)
        {
        }
        return ret;
    }
};
