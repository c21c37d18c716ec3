// Stand-in for Mono.Android's Java.Lang and Java.IO types: Java objects are plain .NET objects here, and
// Java reflection (Class, Method, Field) reads the .NET members of the stand-in's own classes.
using System;
using System.Linq;
using System.Reflection;

namespace Java.Lang
{
    public class Object
    {
        public Class Class => new Class(GetType());

        public static implicit operator Object(string sValue) => sValue == null ? null : new JavaString(sValue);

        private sealed class JavaString : Object
        {
            private readonly string msValue;

            public JavaString(string sValue) => msValue = sValue;

            public override string ToString() => msValue;
        }
    }

    public class Exception : System.Exception
    {
        public Exception(string sMessage) : base(sMessage) { }
    }

    public class ClassCastException : Exception
    {
        public ClassCastException(string sMessage) : base(sMessage) { }
    }

    public sealed class Class : Object
    {
        private static readonly BindingFlags AllMembers = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;
        internal Type Type { get; }

        internal Class(Type type) => Type = type;

        /// <summary>Finds a stand-in class by its Java name, e.g. android.app.ActivityThread.</summary>
        public static Class ForName(string sName)
        {
            // Matches .NET full names without regard to case, whereas Java's Class.forName is
            // case-sensitive.
            var type = typeof(Class).Assembly.GetTypes().FirstOrDefault(t => string.Equals(t.FullName, sName, StringComparison.OrdinalIgnoreCase));
            return type == null ? throw new ClassNotFoundException(sName) : new Class(type);
        }

        public Reflect.Method GetMethod(string sName, params Class[] parameterTypes) =>
            new Reflect.Method(Type.GetMethod(sName, AllMembers, parameterTypes.Select(c => c.Type).ToArray()) ?? throw new NoSuchMethodException(sName));

        public Reflect.Field GetDeclaredField(string sName) =>
            new Reflect.Field(Type.GetField(sName, AllMembers | BindingFlags.DeclaredOnly) ?? throw new NoSuchFieldException(sName));
    }

    public class ClassNotFoundException : Exception
    {
        public ClassNotFoundException(string sMessage) : base(sMessage) { }
    }

    public class NoSuchMethodException : Exception
    {
        public NoSuchMethodException(string sMessage) : base(sMessage) { }
    }

    public class NoSuchFieldException : Exception
    {
        public NoSuchFieldException(string sMessage) : base(sMessage) { }
    }
}

namespace Java.Lang.Reflect
{
    public sealed class Method : Java.Lang.Object
    {
        private readonly MethodInfo mmiMethod;

        internal Method(MethodInfo miMethod) => mmiMethod = miMethod;

        public Java.Lang.Object Invoke(Java.Lang.Object receiver, params Java.Lang.Object[] args) =>
            (Java.Lang.Object)mmiMethod.Invoke(receiver, args);
    }

    public sealed class Field : Java.Lang.Object
    {
        private readonly FieldInfo mfiField;

        internal Field(FieldInfo fiField) => mfiField = fiField;

        /// <summary>Java refuses a private field until it is made accessible.</summary>
        public bool Accessible { get; set; }

        public Java.Lang.Object Get(Java.Lang.Object receiver) => (Java.Lang.Object)Read(receiver);

        public bool GetBoolean(Java.Lang.Object receiver) => (bool)Read(receiver);

        private object Read(Java.Lang.Object receiver)
        {
            // Throws a plain Java.Lang.Exception whose message names IllegalAccessException, where
            // Java throws a distinct IllegalAccessException type that can be caught by its own
            // type.
            if (!mfiField.IsPublic && !Accessible)
                throw new Java.Lang.Exception("IllegalAccessException: " + mfiField.Name);
            return mfiField.GetValue(receiver);
        }
    }
}

namespace Java.IO
{
    public sealed class FileDescriptor : Java.Lang.Object
    {
        internal string Path { get; }

        internal FileDescriptor(string sPath) => Path = sPath;
    }

    public class FileNotFoundException : Java.Lang.Exception
    {
        public FileNotFoundException(string sMessage) : base(sMessage) { }
    }
}
