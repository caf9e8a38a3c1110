// Stand-in for the rest of Il2CppInterop that the plug-in names: Il2CppObjectBase (the managed
// wrapper of a game object), ClassInjector, Il2CppInteropUtils and the version-specific wrappers
// of native class and method structs.
using System.Reflection;
using Il2CppInterop.Runtime.Runtime;
using Il2CppInterop.Runtime.Runtime.VersionSpecific.Class;
using Il2CppInterop.Runtime.Runtime.VersionSpecific.MethodInfo;

namespace Il2CppInterop.Runtime.InteropTypes
{
    public class Il2CppObjectBase
    {
        public Il2CppObjectBase(nint pointer) => Pointer = pointer;
        public nint Pointer { get; }
    }
}

namespace Il2CppInterop.Runtime.Injection
{
    public static class ClassInjector
    {
        private static readonly HashSet<Type> Registered = new();
        public static bool IsTypeRegisteredInIl2Cpp<T>() => Registered.Contains(typeof(T));
        /// <summary>
        /// Only records the type so that IsTypeRegisteredInIl2Cpp answers true. The real
        /// ClassInjector also creates a native IL2CPP class for it, which this stub never does.
        /// </summary>
        public static void RegisterTypeInIl2Cpp<T>() => Registered.Add(typeof(T));
    }
}

namespace Il2CppInterop.Common
{
    public static class Il2CppInteropUtils
    {
        /// <summary>The static NativeMethodInfoPtr_ field an interop assembly keeps for a generated method.</summary>
        public static FieldInfo? GetIl2CppMethodInfoPointerFieldForGeneratedMethod(MethodBase method) =>
            method.DeclaringType?.GetFields(BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public)
                .FirstOrDefault(field => field.FieldType == typeof(nint) && field.Name.StartsWith("NativeMethodInfoPtr_" + method.Name + "_", StringComparison.Ordinal));
    }
}

namespace Il2CppInterop.Runtime.Runtime
{
    public struct Il2CppClass { }
    public struct Il2CppMethodInfo { }

    public static unsafe class UnityVersionHandler
    {
        /// <summary>
        /// Reads the stub registry instead of choosing a native struct layout by the game's Unity
        /// version, as the real UnityVersionHandler does.
        /// </summary>
        public static INativeClassStruct Wrap(Il2CppClass* klass) => new NativeClass((nint)klass);
        public static INativeMethodInfoStruct Wrap(Il2CppMethodInfo* method) => new NativeMethod((nint)method);

        private sealed class NativeClass(nint klass) : INativeClassStruct
        {
            private Il2CppRegistry.Class? Known => Il2CppRegistry.Classes.GetValueOrDefault(klass);
            public Il2CppMethodInfo** Methods => (Il2CppMethodInfo**)(Known?.Methods ?? 0);
            public ushort MethodCount => (ushort)(Known?.MethodList.Count ?? 0);
        }

        private sealed class NativeMethod(nint method) : INativeMethodInfoStruct
        {
            public nint MethodPointer => *(nint*)method;
        }
    }
}

namespace Il2CppInterop.Runtime.Runtime.VersionSpecific.Class
{
    public unsafe interface INativeClassStruct
    {
        Il2CppMethodInfo** Methods { get; }
        ushort MethodCount { get; }
    }
}

namespace Il2CppInterop.Runtime.Runtime.VersionSpecific.MethodInfo
{
    public interface INativeMethodInfoStruct
    {
        nint MethodPointer { get; }
    }
}
