/*
 * Raises PropertyChanged from a lambda naming the property, such as () => StatusMessage, so the
 * name comes from compiled code rather than a string literal; FileBase's setters use it for their
 * notifications.
 */
using System;
using System.Collections.Concurrent;
using System.Windows.Threading;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Reflection;
using System.Linq.Expressions;

namespace Simple.FileEditor
{
    public static class NotificationExtensions
    {
        public static void Notify(this PropertyChangedEventHandler eventHandler, Expression<Func<object>> expression)
        {
            if (eventHandler == null)
                return;

            var lambda = (LambdaExpression)expression;
            MemberExpression memberExpression;
            // Int or bool properties are boxed to object, wrapping the member access in a Convert
            // node that is unwrapped here.
            if (lambda.Body is UnaryExpression)
                memberExpression = ((lambda.Body as UnaryExpression).Operand as MemberExpression);
            else
                memberExpression = lambda.Body as MemberExpression;

           // For () => Prop inside an instance member, the access target is a constant holding the
           // instance, which becomes each handler's sender.
           ConstantExpression constantExpression = memberExpression.Expression as ConstantExpression;
           PropertyInfo propertyInfo = memberExpression.Member as PropertyInfo;

           foreach (Delegate del in eventHandler.GetInvocationList())
           {
               del.DynamicInvoke(constantExpression.Value, new PropertyChangedEventArgs(propertyInfo.Name));
           }
        }
    }
}
