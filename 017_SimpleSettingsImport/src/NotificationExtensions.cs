/*
 * Raises PropertyChanged from a lambda such as () => this.Count, so the property name comes from
 * the expression tree instead of a string literal.
 */
using System;
using System.ComponentModel;
using System.Linq.Expressions;
using System.Reflection;

namespace Simple.Settings.Import
{
  public static class NotificationExtensions
  {
    public static void Notify(
      this PropertyChangedEventHandler eventHandler,
      Expression<Func<object>> expression)
    {
      if (eventHandler == null)
        return;

      LambdaExpression lambdaExpression = expression;

      MemberExpression memberExpression;
      // A value-type property is boxed to object, so the body arrives as a Convert node whose
      // operand is the member access.
      if (lambdaExpression.Body is UnaryExpression)
      {
        UnaryExpression body = (UnaryExpression)lambdaExpression.Body;
        memberExpression = body.Operand as MemberExpression;
      }
      else
        memberExpression = lambdaExpression.Body as MemberExpression;

      // For this.Count the member's target is a constant holding the instance, which becomes the
      // event sender.
      ConstantExpression constantExpression = memberExpression.Expression as ConstantExpression;

      PropertyInfo member = memberExpression.Member as PropertyInfo;

      // Each subscriber is called separately through DynamicInvoke with that sender and the
      // property's name.
      foreach (Delegate invocation in eventHandler.GetInvocationList())
        invocation.DynamicInvoke(constantExpression.Value, new PropertyChangedEventArgs(member.Name));
    }
  }
}
