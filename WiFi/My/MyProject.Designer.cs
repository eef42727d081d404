#pragma warning disable 1591

using System;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Threading;

namespace My {
    
    
    /// <summary>
    /// Provides strongly-typed access to each Web service the application consumes, as well as direct access
    /// to each Web service method.
    /// </summary>
    [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
    [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "8.0.0.0")]
    internal sealed class MyProject {
        
        private static readonly ThreadSafeObjectProvider<MyWebServices> m_MyWebServicesObjectProvider = new ThreadSafeObjectProvider<MyWebServices>();
        
        internal static MyWebServices WebServices {
            [global::System.Diagnostics.DebuggerHidden()]
            get {
                return m_MyWebServicesObjectProvider.GetInstance;
            }
        }
        
        /// <summary>
        /// This class provides access to each direct instance of each Web service component that is consumed by the current project, 
        /// or to a new instance of the Web service component that is consumed by the current project.
        /// </summary>
        [global::Microsoft.VisualBasic.MyGroupCollectionAttribute("System.Web.Services.Protocols.SoapHttpClientProtocol", "Create__Instance__", "Dispose__Instance__", "")]
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        internal sealed class MyWebServices {
            
            [global::System.Diagnostics.DebuggerHidden()]
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
            public override bool Equals(object o) {
                return base.Equals(RuntimeHelpers.GetObjectValue(o));
            }
            
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
            [global::System.Diagnostics.DebuggerHidden()]
            public override int GetHashCode() {
                return base.GetHashCode();
            }
            
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
            [global::System.Diagnostics.DebuggerHidden()]
            internal new Type GetType() {
                return typeof(MyWebServices);
            }
            
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
            [global::System.Diagnostics.DebuggerHidden()]
            public override string ToString() {
                return base.ToString();
            }
            
            [global::System.Diagnostics.DebuggerHidden()]
            private static T Create__Instance__<T>(T instance) where T : new() {
                if ((instance == null)) {
                    return new T();
                }
                else {
                    return instance;
                }
            }
            
            [global::System.Diagnostics.DebuggerHidden()]
            private void Dispose__Instance__<T>(ref T instance) {
                instance = default(T);
            }
        }
        
        // Thread safe.
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
        [global::System.Runtime.InteropServices.ComVisibleAttribute(false)]
        internal sealed class ThreadSafeObjectProvider<T> where T : new() {
            
            [global::System.Runtime.CompilerServices.SpecialName()]
            private string m_ThreadStaticValueName;
            
            internal T GetInstance {
                get {
                    if ((this.m_ThreadStaticValueName == null) 
                                || (this.m_ThreadStaticValueName.Length == 0)) {
                        Random NameGenerator = new Random();
                        this.m_ThreadStaticValueName = string.Format(CultureInfo.CurrentCulture, "{0}.Microsoft.VisualBasic.CompilerServices.ProjectData", NameGenerator.Next());
                    }
                    LocalDataStoreSlot TempSlot = Thread.GetNamedDataSlot(this.m_ThreadStaticValueName);
                    object TempValue = RuntimeHelpers.GetObjectValue(Thread.GetData(TempSlot));
                    T Value = Microsoft.VisualBasic.CompilerServices.Conversions.ToGenericParameter<T>(RuntimeHelpers.GetObjectValue(TempValue));
                    if ((Value == null)) {
                        Value = new T();
                        Thread.SetData(TempSlot, Value);
                    }
                    return Value;
                }
            }
        }
    }
}
