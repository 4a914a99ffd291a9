/*
 * Adapts an IFunction for formula columns. Evaluation passes the argument array straight to the
 * function, and the result type normally comes from the function itself. The CAST variant ignores
 * the function it is given, evaluates with its own CastFunction, and derives the type from the
 * target-type argument instead.
 */
using EvdeFen.Sql;
namespace SharePointProvider {
    internal class FunctionEvaluator {
        protected IFunction function;
        
        public FunctionEvaluator(IFunction func) {
            function=func;
        }

        public object Evaluate(object[] args) {
            object result=function.Evaluate(args);
            return result;
        }

        public virtual int GetReturnType(ItemList<ISqlNode> child) {
            int fType = function.GetReturnDataType();
            return fType;
        }
    }


    internal sealed class CastFunctionEvaluator:FunctionEvaluator {
        private static ValueFormatter formatter=null;

        private static ValueConverter converter;

        static CastFunctionEvaluator() {
            formatter=ValueFormatter.ValueConverter.GetInstance();
            converter=new ValueConverter();
            formatter.SetStrict(false);
        }

        /// <summary>
        /// The func argument is not used; a new CastFunction is always wrapped.
        /// </summary>
        public CastFunctionEvaluator(IFunction func):base(new CastFunction()) {
        }

        private int ResolveType(string targetType) {
            int dataType=CastFunction.GetDataType(targetType);
            return dataType;
        }

        public override int GetReturnType(ItemList<ISqlNode> child) {
            // The target type is the second child, so at least two children must exist. That
            // child's expression is evaluated, read as a string, and mapped to a type code by
            // CastFunction.GetDataType. The method returns -1 when the child has no expression, is
            // not a column node, or is not evaluatable.
            JoinNode c=(JoinNode)child.Get(1);
            if (c.HasExpression() && c is IColumnNode) {
                SqlExpression se=((IColumnNode)c).GetSourceExpression();
                if (se.IsEvaluatable()) {
                    return ResolveType(se.Evaluate().GetValueAsString("varchar"));
                }
            }
            return -1;
        }
    }
}
