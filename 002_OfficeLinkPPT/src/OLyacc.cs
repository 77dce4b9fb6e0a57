/*
 * Turns script text into OLInterpreter code in one pass and hands it to Execute. yylex keeps one
 * token of lookahead in yychar, with its value in yylval. The recursive-descent methods consume
 * that token through yyaccept and yyvalue, and emit code as soon as each construct is recognized.
 * Expressions become NodeData trees through MakeNode and MakeExpr and are emitted by GenExpr,
 * while if and while are laid out with NewLabel, JPF, JMP and LBL. Callers call yyopentext, then
 * yyparse, run yyexecute only when yyparse returned 0, and then call yyclose, which calls
 * InitAllTable.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
//--------------------------------------------------------------------------
// OLyacc.cs
//--------------------------------------------------------------------------
/// <summary>
/// The script language: a lexer and a parser whose actions generate OLInterpreter's intermediate
/// code, which yyexecute then runs.
/// </summary>
class OLyacc : OLInterpreter
{
    /// <summary>
    /// Thrown from any depth of the lexer or parser and caught only in yyparse, so one bad token
    /// abandons the whole parse; yyparse does not undo code already emitted, so callers skip
    /// yyexecute when it returns 1.
    /// </summary>
    class yySyntaxError : Exception { }

    TextReader yyin;        // 入力
    int yylineno;           // 読み込み中の行
    int yytokenline;        // 先読みトークンの行
    int yychar;             // 先読みトークン（0 は終端）
    /// <summary>
    /// Set only for NUMBER (a decimal), STRING, ID (the name) and FUNCID (the FuncTable code);
    /// other tokens leave the previous value, so it is read only through yyvalue right after
    /// matching one of these.
    /// </summary>
    object yylval;          // 先読みトークンの値

    // 組込関数
    static readonly Dictionary<string, int> FuncTable = new Dictionary<string, int>
    {
        { "OpenExcel", FUNC_OPEN_EXCEL }, { "CloseExcel", FUNC_CLOSE_EXCEL },
        { "SelectSheet", FUNC_SELECT_SHEET }, { "Replace", FUNC_REPLACE },
        { "SetExcelObject", FUNC_SET_EXCEL_OBJECT }, { "SetPictureFile", FUNC_SET_PICTURE_FILE },
        { "Print", FUNC_PRINT }, { "Input", FUNC_INPUT },
        { "SelectSlide", FUNC_SELECT_SLIDE }, { "SelectViewType", FUNC_SELECT_VIEW_TYPE },
    };

    // 予約語
    static readonly Dictionary<string, int> KeywordTable = new Dictionary<string, int>
    {
        { "if", IF }, { "else", ELSE }, { "while", WHILE },
    };

    // 二文字の演算子
    static readonly Dictionary<string, int> PairTable = new Dictionary<string, int>
    {
        { "==", EQ }, { "!=", NTE }, { "<=", LE }, { ">=", GE }, { "&&", ANDAND }, { "||", OROR },
    };

    // 二項演算子（優先順位の低い順）
    static readonly int[][] BinaryTable =
    {
        new int[] { OROR }, new int[] { ANDAND }, new int[] { OR }, new int[] { EXOR }, new int[] { AND },
        new int[] { EQ, NTE }, new int[] { LT, LE, GT, GE }, new int[] { ADD, SUB }, new int[] { MUL, DIV },
    };

    //-------------------------------------------------
    // 制御メソッド
    //-------------------------------------------------
    public void yyopentext(TextReader reader)
    {
        // Must be called before yyparse; numbering starts at 1 and rises as yylex skips newlines
        // and comment lines.
        yyin = reader;
        yylineno = 1;
    }

    /// <summary>
    /// Parses the whole script and generates its code. Returns 0 when it parsed; otherwise writes
    /// the line of the offending token to the debug window and returns 1.
    /// </summary>
    public int yyparse()
    {
        try
        {
            // Primes the lookahead; an empty or comment-only script gives 0 at once, so no
            // statement is parsed and yyparse still returns 0.
            yychar = yylex();
            while (yychar != 0) statement();
            // Called once, after the last statement has emitted its code, and skipped when parsing
            // fails.
            DefineLabel();
            return 0;
        }
        catch (yySyntaxError)
        {
            MyLib.Debug.WriteLine("Syntax error (line " + yytokenline + ")");
            return 1;
        }
    }

    public void yyexecute(bool vflg)
    {
        Execute(vflg);
    }

    public void yyclose()
    {
        InitAllTable();
    }

    public void yyclose_office()
    {
        CloseOffice();
    }

    //-------------------------------------------------
    // 字句解析
    //-------------------------------------------------
    int yylex()
    {
        int c = yyin.Read();
        // 空白とコメントの読み飛ばし
        while (c == '/' && yyin.Peek() == '/' || c != -1 && char.IsWhiteSpace((char)c))
        {
            // ReadLine consumes the rest of the comment line including its newline, which is why a
            // '/' also counts one line below.
            if (c == '/') yyin.ReadLine();
            if (c == '\n' || c == '/') yylineno++;
            c = yyin.Read();
        }
        // Recorded after skipping, so an error points at the token and not at the blank lines
        // before it.
        yytokenline = yylineno;
        if (c == -1) return 0;

        StringBuilder sb = new StringBuilder();
        if (char.IsDigit((char)c))
        {
            sb.Append((char)c);
            // At most one '.' is taken, so '1.5.2' lexes as 1.5 followed by '.'; Peek's -1 cast to
            // char is not a digit, so end of input ends the number.
            while (char.IsDigit((char)yyin.Peek()) || yyin.Peek() == '.' && sb.ToString().IndexOf('.') < 0)
                sb.Append((char)yyin.Read());
            // InvariantCulture keeps '.' as the decimal point whatever the user's locale; values
            // are decimal, so 62.5 + 1 gives exactly 63.5.
            yylval = decimal.Parse(sb.ToString(), CultureInfo.InvariantCulture);
            return NUMBER;
        }
        if (c == '"')
        {
            // エスケープなし：Windows のパスをそのまま書ける
            while ((c = yyin.Read()) != '"')
            {
                // An unterminated string throws here; yytokenline still holds the line of the
                // opening quote.
                if (c == -1) throw new yySyntaxError();
                // Newlines inside a string are kept in its value and still counted.
                if (c == '\n') yylineno++;
                sb.Append((char)c);
            }
            yylval = sb.ToString();
            return STRING;
        }
        if (char.IsLetter((char)c) || c == '_')
        {
            sb.Append((char)c);
            while (yyin.Peek() != -1 && (char.IsLetterOrDigit((char)yyin.Peek()) || yyin.Peek() == '_'))
                sb.Append((char)yyin.Read());
            string name = sb.ToString();
            // Keywords are checked before built-ins and variables, so 'if' can never be a
            // variable; the lookup is case-sensitive, so 'If' lexes as an ID.
            if (KeywordTable.ContainsKey(name)) return KeywordTable[name];
            if (FuncTable.ContainsKey(name))
            {
                // The FuncTable code travels in yylval to statement, which passes it to
                // MakeFuncCode.
                yylval = FuncTable[name];
                return FUNCID;
            }
            yylval = name;
            return ID;
        }
        // 二文字の演算子
        string pair = "" + (char)c + (char)yyin.Peek();
        // At end of input Peek's -1 becomes char 0xFFFF and matches no pair. The second character
        // is consumed only on a match, so in '!x' the 'x' is left for the next call.
        if (PairTable.ContainsKey(pair))
        {
            yyin.Read();
            return PairTable[pair];
        }
        // '<' and '>' alone map to named tokens, unlike the other single characters.
        if (c == '<') return LT;
        if (c == '>') return GT;
        // 一文字の演算子は文字コードがそのままトークン
        return c;
    }

    //-------------------------------------------------
    // 構文解析
    //-------------------------------------------------
    void yyaccept(int token)
    {
        // The lookahead advances only after a match, so on error yychar and yytokenline still
        // describe the offending token.
        if (yychar != token) throw new yySyntaxError();
        yychar = yylex();
    }

    object yyvalue(int token)
    {
        // yylval is saved first because yyaccept calls yylex, which overwrites it.
        object val = yylval;
        yyaccept(token);
        return val;
    }

    void statement()
    {
        int l1, l2;
        switch (yychar)
        {
            // The value is emitted first and then POP with the variable's GetIdTable entry, so the
            // right side is evaluated before the store.
            case ID:        // ID = expr ;
                object name = yyvalue(ID);
                yyaccept(ASGN);
                GenExpr(expr());
                yyaccept(';');
                GenCode(POP, GetIdTable(name));
                break;

            case EXL:       // @ primary = expr ;  セルへの代入
                yyaccept(EXL);
                // Only a primary may follow '@' here, so the address is a number, string, variable
                // or parenthesized expression; '@"A1" = 1;' names cell A1.
                NodeData cell = primary();
                yyaccept(ASGN);
                // The cell and the value become one ASGN node, emitted as a single expression
                // rather than with the POP used for variables.
                GenExpr(MakeExpr(ASGN, cell, expr()));
                yyaccept(';');
                break;

            case FUNCID:    // FUNCID ( [expr {, expr}] ) ;
                object funcId = yyvalue(FUNCID);
                int paramNum = 0;
                yyaccept('(');
                // Arguments are emitted left to right; a comma is required only between them, so
                // 'F()' passes zero and 'F(,x)' is a syntax error.
                while (yychar != ')')
                {
                    if (paramNum > 0) yyaccept(',');
                    GenExpr(expr());
                    paramNum++;
                }
                yyaccept(')');
                yyaccept(';');
                // Emitted after all the arguments, together with their count.
                MakeFuncCode(funcId, paramNum);
                break;

            case IF:        // if ( expr ) statement [else statement]
                yyaccept(IF);
                yyaccept('(');
                GenExpr(expr());
                yyaccept(')');
                // Without else the layout is: cond, JPF l1, then-part, LBL l1. With else it is:
                // cond, JPF l1, then-part, JMP l2, LBL l1, else-part, LBL l2. An else binds to the
                // nearest if, because the inner statement() call reaches it first.
                l1 = NewLabel();
                GenCode(JPF, l1);
                statement();
                if (yychar == ELSE)
                {
                    yyaccept(ELSE);
                    l2 = NewLabel();
                    GenCode(JMP, l2);
                    GenCode(LBL, l1);
                    statement();
                    GenCode(LBL, l2);
                }
                else
                {
                    GenCode(LBL, l1);
                }
                break;

            case WHILE:     // while ( expr ) statement
                yyaccept(WHILE);
                // Layout: LBL l1, cond, JPF l2, body, JMP l1, LBL l2; l1 sits before the
                // condition, so the condition is tested again on every pass.
                l1 = NewLabel();
                l2 = NewLabel();
                GenCode(LBL, l1);
                yyaccept('(');
                GenExpr(expr());
                yyaccept(')');
                GenCode(JPF, l2);
                statement();
                GenCode(JMP, l1);
                GenCode(LBL, l2);
                break;

            case '{':       // { statement* }
                yyaccept('{');
                while (yychar != '}') statement();
                yyaccept('}');
                break;

            default:
                // Any other token cannot start a statement, for example a bare expression such as
                // '1 + 2;'.
                throw new yySyntaxError();
        }
    }

    NodeData expr()
    {
        // Starts at level 0, the lowest precedence (||).
        return binary(0);
    }

    // 二項演算（左結合）
    NodeData binary(int level)
    {
        // Past the last BinaryTable level (* and /), operands come from unary, so unary minus
        // binds tighter than '*': '-2 * 3 + 0.5' is ((-2)*3)+0.5 = -5.5.
        if (level == BinaryTable.Length) return unary();
        NodeData left = binary(level + 1);
        // Looping at the same level instead of recursing makes operators left-associative: '10 - 4
        // - 3' becomes (10-4)-3 = 3.
        while (Array.IndexOf(BinaryTable[level], yychar) >= 0)
        {
            int op = yychar;
            yyaccept(op);
            // The right operand is parsed one level up, so '1 + 2 * 3' builds the '*' node first
            // and then the '+': 1 + 6.
            left = MakeExpr(op, left, binary(level + 1));
        }
        return left;
    }

    // 単項演算
    NodeData unary()
    {
        switch (yychar)
        {
            case SUB:
                yyaccept(SUB);
                // Unary operators recurse into unary, so they nest ('!!x', '- -x') and bind
                // tighter than any binary operator; '-' becomes MINUS to keep it apart from binary
                // SUB.
                return MakeExpr(MINUS, unary(), null);
            case NOT:
            case EXL:
                int op = yychar;
                yyaccept(op);
                // '@' used as an operator reads a cell, e.g. @"B3", or @a where the variable a
                // holds the address.
                return MakeExpr(op, unary(), null);
            default:
                return primary();
        }
    }

    NodeData primary()
    {
        switch (yychar)
        {
            case NUMBER:
                // yyvalue moves the token's value into the node: a decimal, a string, or the
                // variable's name.
                return MakeNode(NUMBER, yyvalue(NUMBER));
            case STRING:
                return MakeNode(STRING, yyvalue(STRING));
            case ID:
                return MakeNode(ID, yyvalue(ID));
            case '(':
                yyaccept('(');
                // Parentheses restart at the lowest precedence, so '(1 + 2) * 3' is 9.
                NodeData node = expr();
                yyaccept(')');
                return node;
            default:
                throw new yySyntaxError();
        }
    }
};
