/*
 * Returns the member that a lambda such as x => x.Name selects, looking through one unary node
 * when the body is wrapped in a conversion.
 */
using System.Linq.Expressions;
using System.Reflection;

namespace Lansarix
{
    public static class ExtentionMethods
    {
        public static MemberInfo GetMemberInfo(this Expression expression)
        {
            var lambda = (LambdaExpression)expression;

            MemberExpression memberExpression;
            // Any other body shape makes the casts throw InvalidCastException.
            if (lambda.Body is UnaryExpression)
            {
                var unaryExpression = (UnaryExpression)lambda.Body;
                memberExpression = (MemberExpression)unaryExpression.Operand;
            }
            else
            {
                memberExpression = (MemberExpression)lambda.Body;
            }

            return memberExpression.Member;
        }     
    }
}
