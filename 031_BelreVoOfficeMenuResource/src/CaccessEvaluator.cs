/*
 * Evaluates and rewrites caccess expressions. These are boolean formulas over right names, joined
 * by AND, OR, ! and parentheses. CaccessPrune passes its expression and the user's CaccessInfo to
 * PruningExpInterpreter. The interpreter uppercases caccess text, has PruningExpParser tokenize it
 * and build a syntax tree with an operator-precedence stack, then asks each leaf whether the
 * rights list grants that name. Any failure while parsing or evaluating yields false, which
 * CaccessPrune turns into a prune. ConvertPostfixToInfix and MergeTwoCaccess reuse the node types,
 * relying on each node's ToString to print infix with only the parentheses precedence requires.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.MenuResource
{
    /// <summary>
    /// Prune rule holding one caccess expression; the expression is parsed again on every
    /// evaluation, so no tree is kept between elements.
    /// </summary>
    public class CaccessPrune : Prune
    {
        private readonly string _caccess;
        public CaccessPrune(string caccess)
        {
            _caccess = caccess;
        }

        /// <summary>
        /// Returns true when the element should be removed, the inverse of the interpreter's keep
        /// verdict, so an empty or unparsable expression prunes.
        /// </summary>
        public bool PruneElement(CaccessInfo list)
        {
            return !PruningExpInterpreter.Interpret(_caccess, list, PruneInfo.PruneType.CaccessPrune);
        }

        /// <summary>
        /// Maps the caccess check onto the generic prune call, giving only Prune or Keep and never
        /// Change or Ignore.
        /// </summary>
        public override PruneResult PruneElement(PruneArgs args)
        {
            return PruneElement(args.UserInfo.CaccessInfo) ? PruneResult.Prune : PruneResult.Keep;
        }
    }

    public static class PruningExpParser
    {
        /// <summary>
        /// The TS_ entries are the token types ConstructSyntaxTree switches on; the IS_ entries are
        /// whitespace kinds marked as skipped in Tokens.
        /// </summary>
        public enum Symbols
        {
            //terminals
            TS_PruningExpOperand,
            TS_Or,
            TS_And,
            TS_Not,
            TS_LeftParenthesis,
            TS_RightParenthesis,
            TS_End,

            //non-terminals
            S_E, //E-> TA
            S_T, //T-> FB
            S_A, //A-> OrT A | e
            S_F, //F-> !F | ident | ( E )
            S_B, //B-> AndF B | e

            //ignores
            IS_WhiteSpace,
            IS_Tab,
            IS_NewLine
        }

        #region Grammar
        /// <summary>
        /// Regex pattern per terminal handed to Parser.Parse; the trailing true marks whitespace,
        /// tab and newline matches as ignorable, and operand names may contain letters, digits,
        /// underscores and dots.
        /// </summary>
        private static readonly TokenDefinition<Symbols>[] Tokens = new[]                   
            {  
                new TokenDefinition<Symbols> (@"\(", Symbols.TS_LeftParenthesis),
                new TokenDefinition<Symbols> (@"\)", Symbols.TS_RightParenthesis),
                new TokenDefinition<Symbols> ("!", Symbols.TS_Not),
                new TokenDefinition<Symbols> ("AND", Symbols.TS_And),
                new TokenDefinition<Symbols> ("OR", Symbols.TS_Or),
                new TokenDefinition<Symbols> ("[A-Za-z0-9_\\.]+", Symbols.TS_PruningExpOperand),
                new TokenDefinition<Symbols> (@"\s+", Symbols.IS_WhiteSpace, true),
                new TokenDefinition<Symbols> (@"\t+", Symbols.IS_Tab, true),
                new TokenDefinition<Symbols> (@"\n+", Symbols.IS_NewLine, true),
            };

        //Readability Helper Methods for Parse Table
        private static bool LeftAssociative(Symbols op)
        {
            // Only ! counts as right-associative, so a new ! never pops an earlier one and !!A
            // nests as Not(Not(A)).
            return op != Symbols.TS_Not;
        }

        /// <summary>
        /// OR binds loosest, then AND, then !, so A OR B AND C groups as A OR (B AND C); the left
        /// parenthesis entry is never compared because popping stops at a left parenthesis.
        /// </summary>
        private static readonly Dictionary<Symbols, int> PriorityMap = new Dictionary<Symbols, int>
            {
                { Symbols.TS_Or, 0 },
                { Symbols.TS_And, 1 },
                { Symbols.TS_Not, 2 },
                { Symbols.TS_LeftParenthesis, 3 }
            };

        /// <summary>
        /// Predictive parse table for Parser.Parse, keyed by non-terminal and then by lookahead
        /// terminal; each value lists the symbols that replace the non-terminal, and an empty list
        /// is the empty production, as for B before OR, ) or end.
        /// </summary>
        private static readonly Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>> ParseTable = new Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>>
            {
                { Symbols.S_E, new Dictionary<Symbols,List<Symbols>>
                                    {
                                        { Symbols.TS_Not, new List<Symbols>{Symbols.S_T, Symbols.S_A} },
                                        { Symbols.TS_PruningExpOperand, new List<Symbols>{Symbols.S_T, Symbols.S_A} },
                                        { Symbols.TS_LeftParenthesis, new List<Symbols>{Symbols.S_T, Symbols.S_A} }
                                    }
                },
                { Symbols.S_T, new Dictionary<Symbols,List<Symbols>> 
                                    {
                                        { Symbols.TS_Not, new List<Symbols>{Symbols.S_F, Symbols.S_B} },
                                        { Symbols.TS_PruningExpOperand,  new List<Symbols>{Symbols.S_F, Symbols.S_B} },
                                        { Symbols.TS_LeftParenthesis,  new List<Symbols>{Symbols.S_F, Symbols.S_B} },                
                                    } 
                },
                { Symbols.S_A, new Dictionary<Symbols,List<Symbols>> 
                                    {
                                        { Symbols.TS_Or,  new List<Symbols>{Symbols.TS_Or, Symbols.S_E} },
                                        { Symbols.TS_RightParenthesis,  new List<Symbols>{} },
                                        { Symbols.TS_End,  new List<Symbols>{} },
                                    } 
                },
                { Symbols.S_F, new Dictionary<Symbols,List<Symbols>> 
                                    {
                                        { Symbols.TS_Not,  new List<Symbols>{Symbols.TS_Not, Symbols.S_F} },
                                        { Symbols.TS_PruningExpOperand,  new List<Symbols>{Symbols.TS_PruningExpOperand} },
                                        { Symbols.TS_LeftParenthesis,  new List<Symbols>{Symbols.TS_LeftParenthesis, Symbols.S_E, Symbols.TS_RightParenthesis} },
                                    } 
                },
                { Symbols.S_B, new Dictionary<Symbols,List<Symbols>>
                                     {
                                        { Symbols.TS_Or,  new List<Symbols>{} },
                                        { Symbols.TS_And,  new List<Symbols>{Symbols.TS_And, Symbols.S_T} },
                                        { Symbols.TS_RightParenthesis,  new List<Symbols>{} },
                                        { Symbols.TS_End,  new List<Symbols>{} },
                                    } 
                },
            };

        #endregion

        #region AST

        /// <summary>
        /// Base of the expression tree: Interpret evaluates a subtree against a rights list, and
        /// subclasses override ToString to print infix text.
        /// </summary>
        public abstract class PruningExpAstNode<T>
        {
            public abstract bool Interpret(UserRightsInfo list);
        }

        internal abstract class UnaryOperatorNode<T> : PruningExpAstNode<T>
        {
            public PruningExpAstNode<T> Next { get; set; }
        }

        internal abstract class BinaryOperatorNode<T> : PruningExpAstNode<T>
        {
            public PruningExpAstNode<T> Left { get; set; }
            public PruningExpAstNode<T> Right { get; set; }
        }

        internal class NotNode : UnaryOperatorNode<Symbols>
        {
            public override bool Interpret(UserRightsInfo list)
            {
                return !Next.Interpret(list);
            }

            public override string ToString()
            {
                // A leaf or another negation prints as !X, while anything binary is wrapped, so
                // Not(Or(A,B)) prints as !(A OR B) and keeps its meaning when parsed again.
                return (Next is PruneNode || Next is NotNode) ? ("!" + Next.ToString()) : ("!(" + Next.ToString() + ")");
            }
        }

        internal class AndNode : BinaryOperatorNode<Symbols>
        {
            public override bool Interpret(UserRightsInfo list)
            {
                return Left.Interpret(list) && Right.Interpret(list);
            }

            public override string ToString()
            {
                // An OR on the left must be wrapped because AND binds tighter: And(Or(A,B),C)
                // prints as (A OR B) AND C.
                string leftStr = (Left is OrNode) ? "(" + Left.ToString() + ")" : Left.ToString();
                // A right-hand AND is wrapped too, so And(A, And(B,C)) prints A AND (B AND C) and
                // parses back to the same right-nested shape rather than a left-nested one.
                string rightStr = (Right is OrNode || Right is AndNode) ? "(" + Right.ToString() + ")" : Right.ToString();
                return leftStr + " AND " + rightStr;
            }
        }

        internal class OrNode : BinaryOperatorNode<Symbols>
        {
            public override bool Interpret(UserRightsInfo list)
            {
                return Left.Interpret(list) || Right.Interpret(list);
            }

            public override string ToString()
            {
                // Nothing binds looser than OR, so the left side never needs parentheses.
                string leftStr = Left.ToString();
                string rightStr = (Right is OrNode) ? "(" + Right.ToString() + ")" : Right.ToString(); //In order to merge types of prunes into one expression correctly
                return leftStr + " OR " + rightStr;
            }
        }

        internal class PruneNode : PruningExpAstNode<Symbols>
        {
            private readonly string _pruneToken;
            public PruneNode(string token)
            {
                _pruneToken = token;
            }

            public override bool Interpret(UserRightsInfo list)
            {
                // The token is passed as written; for caccess it was uppercased earlier by the
                // interpreter.
                return list.HasAccess(_pruneToken);
            }

            public override string ToString()
            {
                return _pruneToken;
            }
        }

        /// <summary>
        /// Runs Parser.Parse from start symbol E with the end symbol, token patterns and table; the
        /// resulting token sequence is what ConstructSyntaxTree reads.
        /// </summary>
        public static IEnumerable<Token<Symbols>> Parse(string input)
        {
            return Parser.Parse(input, Symbols.S_E, Symbols.TS_End, Tokens, ParseTable);
        }

        #endregion

        
        /// <summary>
        /// Convert postfix caccess string to infix middle format
        /// </summary>
        /// <param name="postfix">postfix caccess</param>
        /// <returns>infix caccess</returns>
        public static string ConvertPostfixToInfix(string postfix)
        {
            try
            {
                // Uppercasing lets lowercase not, and, or match the switch cases below, and makes
                // leaf names uppercase.
                postfix = postfix.ToUpperInvariant();
                // A null separator array splits on any whitespace, and empty entries from repeated
                // spaces are dropped.
                var operators = postfix.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
                var cache = new Stack<PruningExpAstNode<Symbols>>();
                string result;
                foreach (var op in operators)
                {
                    switch (op)
                    {
                        case "NOT":
                            // An operator with too few operands is skipped rather than failing, so
                            // a leading NOT is ignored.
                            if (cache.Count < 1)
                                break;
                            var notNode = new NotNode();
                            notNode.Next = cache.Pop();
                            cache.Push(notNode);
                            break;
                        case "AND":
                            if (cache.Count < 2)
                                break;
                            var andNode = new AndNode();
                            // The right operand comes off the stack first: A B AND yields
                            // And(A,B), printed A AND B.
                            andNode.Right = cache.Pop();
                            andNode.Left = cache.Pop();
                            cache.Push(andNode);
                            break;
                        case "OR":
                            if (cache.Count < 2)
                                break;
                            var orNode = new OrNode();
                            orNode.Right = cache.Pop();
                            orNode.Left = cache.Pop();
                            cache.Push(orNode);
                            break;
                        default:
                            var pruneNode = new PruneNode(op);
                            cache.Push(pruneNode);
                            break;
                    }
                }
                // Zero or several trees left means the input was not one expression, so the
                // leftovers are joined with OR; for A B, B is popped then A is prepended, giving A
                // OR B in input order, and empty input gives an empty string.
                if (cache.Count != 1)
                {
                    result = "";
                    while (cache.Count > 0)
                    {
                        result = cache.Pop().ToString() + result;
                        if (cache.Count == 0)
                            break;

                        result = " OR " + result;
                    }
                    Console.WriteLine("Detected ill formed postfix caccess string: " + postfix + ", it is converted to a valid form: " + result);
                }
                else
                    result = cache.Pop().ToString();

                return result;
            }
            catch (Exception ex)
            {
                // should return original caccess if this step fails so that privilege won't be changed
                Log.Error("Failed to convert postfix caccess to infix: " + postfix, ex);
                // When the failure comes after uppercasing, the returned text is the uppercased
                // input.
                return postfix;
            }
        }

        /// <summary>
        /// Merge two caccess strings into one
        /// </summary>
        /// <param name="ca1">the left expression</param>
        /// <param name="ca2">the right expression</param>
        /// <param name="isOr">indicate 'or' or 'and' is used when merge two caccess</param>
        /// <returns>one expression</returns>
        public static string MergeTwoCaccess(string ca1, string ca2, bool isOr)
        {
            // Do not consider putting parenthesis to group, which are taken care in 'ToString' of each node
            BinaryOperatorNode<Symbols> node = isOr ? (BinaryOperatorNode<Symbols>) new OrNode() : (BinaryOperatorNode<Symbols>) new AndNode();
            // Both sides are parsed, so an empty, whitespace-only or malformed side throws out of
            // this method uncaught; merging A OR B with C using AND gives (A OR B) AND C.
            node.Left = ConstructSyntaxTree(ca1);
            node.Right = ConstructSyntaxTree(ca2);
            return node.ToString();
        }

        private static int GetPriority(Symbols type)
        {
            var result = 0;
            // TryGetValue leaves 0 for a symbol missing from the map, the same priority as OR.
            PriorityMap.TryGetValue(type, out result);
            return result;
        }

        public static PruningExpAstNode<Symbols> ConstructSyntaxTree(string pruningExp)
        {
            // The interpreter catches this and returns false, so the element is pruned.
            if (string.IsNullOrWhiteSpace(pruningExp))
                throw new ArgumentNullException("caccessExp", "Input caccess string is empty or contains only white spaces");

            var tokens = Parse(pruningExp).ToList();
            var operands = new Stack<PruningExpAstNode<Symbols>>();
            // Starting the operator stack with a left parenthesis and appending a right one makes
            // the last token flush every pending operator, as if the whole input were bracketed.
            tokens.Add(new Token<Symbols>(")", Symbols.TS_RightParenthesis, false));
            var operators = new Stack<Symbols>(new[] { Symbols.TS_LeftParenthesis });
            foreach (var token in tokens)
            {
                switch (token.Type)
                {
                    case Symbols.TS_PruningExpOperand:
                        operands.Push(new PruneNode(token.Value));
                        break;
                    case Symbols.TS_Or:
                    case Symbols.TS_And:
                    case Symbols.TS_Not:
                        // Builds subtrees for stacked operators that bind at least as tightly, or
                        // strictly tighter for !, stopping at a left parenthesis. Trace A OR B AND
                        // C: AND does not pop OR, so the closing ) builds And(B,C) and then Or(A,
                        // And(B,C)).
                        while (operators.Count != 0 && operators.Peek() != Symbols.TS_LeftParenthesis
                            && ((LeftAssociative(token.Type) && GetPriority(operators.Peek()) >= GetPriority(token.Type))
                            || (!LeftAssociative(token.Type) && GetPriority(operators.Peek()) > GetPriority(token.Type))))
                        {
                            var op = operators.Pop();
                            operands.Push(CreateSubtree(op, operands));
                        }
                        operators.Push(token.Type);
                        break;
                    case Symbols.TS_LeftParenthesis:
                        operators.Push(Symbols.TS_LeftParenthesis);
                        break;
                    case Symbols.TS_RightParenthesis:
                        // If no left parenthesis remains, Peek on the empty stack throws
                        // InvalidOperationException, which the interpreter's general catch turns
                        // into false.
                        while (operators.Peek() != Symbols.TS_LeftParenthesis)
                        {
                            var op = operators.Pop();
                            operands.Push(CreateSubtree(op, operands));
                        }
                        // Discards the matching left parenthesis itself.
                        operators.Pop();
                        break;
                    // An end marker from the parser carries no operator or operand and is skipped.
                    case Symbols.TS_End:
                        break;
                    default:
                        throw new CaccessExpSyntaxException("Unexpected input token " + token.Type + " from parser, input: " + pruningExp);
                }
            }

            // Several trees mean operands were left unjoined, and zero leaves nothing to return.
            if (operands.Count != 1)
            {
                throw new CaccessExpSyntaxException("Result stack size is not 1 after evaluation, input: " + pruningExp);
            }

            return operands.Pop();
        }

        /// <summary>
        /// Pops one operand for ! and two for AND or OR, right first because the stack holds them
        /// in reverse; too few operands make Stack.Pop throw InvalidOperationException.
        /// </summary>
        public static PruningExpAstNode<Symbols> CreateSubtree(Symbols op, Stack<PruningExpAstNode<Symbols>> result)
        {
            switch (op)
            {
                case Symbols.TS_Not:
                    return new NotNode { Next = result.Pop() };
                case Symbols.TS_And:
                    var opRight = result.Pop();
                    var opLeft = result.Pop();
                    return new AndNode { Right = opRight, Left = opLeft };
                case Symbols.TS_Or:
                    opRight = result.Pop();
                    opLeft = result.Pop();
                    return new OrNode { Right = opRight, Left = opLeft };
                default:
                    throw new CaccessExpSyntaxException("Unexcpected symbol " + op + " on operator stack");
            }
        }
    }

    public static class PruningExpInterpreter
    {
        /// <summary> Interpreter for pruning expression (caccess/userinfo) </summary>
        /// <param name="pruningExp">The expression string</param>
        /// <param name="list">Pruning rights list</param>
        /// <param name="type">pruning type</param>
        /// <returns>return true to keep it, otherwise prune it</returns>
        public static bool Interpret(string pruningExp, UserRightsInfo list, PruneInfo.PruneType type = PruneInfo.PruneType.CaccessPrune)
        {
            try
            {
                // Only caccess lists get uppercased text; other rights lists see operand names
                // exactly as written.
                if (list is CaccessInfo)
                    pruningExp = pruningExp.ToUpperInvariant(); //For caccess case insensitive
                // The tree is built fresh and evaluated at once; AND and OR short-circuit, so
                // later operands may not be checked.
                var exp = PruningExpParser.ConstructSyntaxTree(pruningExp);
                return exp.Interpret(list);
            }
            catch (FormatException ex)
            {
                Log.Error("Syntax error in caccess string " + pruningExp + ": " + ex.Message);
                // Every failure path returns false, which CaccessPrune turns into pruning the
                // element.
                return false;
            }
            catch (ArgumentNullException ex)
            {
                Log.Error("Caccess expression string is empty or only contains white spaces: " + ex.Message);
                return false;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to process caccess string " + ex.Message);
                return false;
            }
        }
    }
}
