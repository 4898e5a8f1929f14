/*
 * Creates an instance of a type named by string, passing constructorArgs to its constructor, then
 * calls the public method methodName on it with methodArgs and returns the result.
 */
using System;

namespace Sylanix.Formulas
{
    public static class Invoker
    {
        public static object CreateAndInvoke(string typeName, object[] constructorArgs, string methodName, object[] methodArgs)
        {
            // Type.GetType needs a name it can resolve, so types outside the calling assembly or
            // the core library need an assembly-qualified name.
            Type type = Type.GetType(typeName);
            object classObj = Activator.CreateInstance(type, constructorArgs);
            System.Reflection.MethodInfo method = type.GetMethod(methodName);
            return method.Invoke(classObj , methodArgs);
            
        }

        
    }
}
