// A stand-in for Ninject (not served): a small container with only the members the parts call —
// Bind<T>().To<U>() / ToMethod(..), InSingletonScope(), Get<T>(). Like Ninject it builds a type through its
// public constructor with the most parameters it can resolve, and builds unbound concrete types itself.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Ninject.Activation
{
    public interface IContext
    {
        IKernel Kernel { get; }
    }
}

namespace Ninject.Parameters
{
    public interface IParameter
    {
        string Name { get; }
    }
}

namespace Ninject.Syntax
{
    public interface IBindingInSyntax<T>
    {
        IBindingInSyntax<T> InSingletonScope();
        IBindingInSyntax<T> InTransientScope();
    }

    public interface IBindingToSyntax<T>
    {
        IBindingInSyntax<T> To<TImplementation>() where TImplementation : T;
        IBindingInSyntax<T> ToMethod(Func<Ninject.Activation.IContext, T> method);
        IBindingInSyntax<T> ToConstant(T value);
        IBindingInSyntax<T> ToSelf();
    }
}

namespace Ninject
{
    using Ninject.Activation;
    using Ninject.Syntax;

    public class ActivationException : Exception
    {
        public ActivationException(string message, Exception inner = null) : base(message, inner) { }
    }

    public interface IKernel : IDisposable
    {
        IBindingToSyntax<T> Bind<T>();
        T Get<T>();
        object Get(Type service);
        bool CanResolve(Type service);
    }

    public class StandardKernel : IKernel
    {
        private readonly Dictionary<Type, Binding> _bindings = new Dictionary<Type, Binding>();
        private readonly object _lock = new object();

        private class Binding
        {
            public Func<IContext, object> Factory;
            public bool Singleton;
            public bool Made;
            public object Instance;
        }

        private class Context : IContext
        {
            public IKernel Kernel { get; set; }
        }

        private class Syntax<T> : IBindingToSyntax<T>, IBindingInSyntax<T>
        {
            private readonly StandardKernel _kernel;
            private readonly Binding _binding;

            public Syntax(StandardKernel kernel, Binding binding)
            {
                _kernel = kernel;
                _binding = binding;
            }

            public IBindingInSyntax<T> To<TImplementation>() where TImplementation : T
            {
                _binding.Factory = c => _kernel.Build(typeof(TImplementation));
                return this;
            }

            public IBindingInSyntax<T> ToMethod(Func<IContext, T> method)
            {
                _binding.Factory = c => method(c);
                return this;
            }

            public IBindingInSyntax<T> ToConstant(T value)
            {
                _binding.Factory = c => value;
                _binding.Singleton = true;
                return this;
            }

            public IBindingInSyntax<T> ToSelf()
            {
                return To<T>();
            }

            public IBindingInSyntax<T> InSingletonScope()
            {
                _binding.Singleton = true;
                return this;
            }

            public IBindingInSyntax<T> InTransientScope()
            {
                _binding.Singleton = false;
                return this;
            }
        }

        public IBindingToSyntax<T> Bind<T>()
        {
            var binding = new Binding();
            lock (_lock)
            {
                _bindings[typeof(T)] = binding;
            }
            return new Syntax<T>(this, binding);
        }

        public T Get<T>()
        {
            return (T)Get(typeof(T));
        }

        public object Get(Type service)
        {
            Binding binding;
            lock (_lock)
            {
                _bindings.TryGetValue(service, out binding);
            }
            if (binding == null)
            {
                if (service.IsInterface || service.IsAbstract || service.IsPrimitive || service == typeof(string))
                {
                    throw new ActivationException("No matching bindings are available for " + service.FullName);
                }
                return Build(service);
            }
            if (!binding.Singleton)
            {
                return binding.Factory(new Context { Kernel = this });
            }
            lock (binding)
            {
                if (!binding.Made)
                {
                    binding.Instance = binding.Factory(new Context { Kernel = this });
                    binding.Made = true;
                }
                return binding.Instance;
            }
        }

        public bool CanResolve(Type service)
        {
            lock (_lock)
            {
                if (_bindings.ContainsKey(service)) return true;
            }
            return !(service.IsInterface || service.IsAbstract || service.IsPrimitive || service == typeof(string) || service.IsValueType);
        }

        private object Build(Type type)
        {
            var constructor = type.GetConstructors()
                .Where(c => c.GetParameters().All(p => CanResolve(p.ParameterType)))
                .OrderByDescending(c => c.GetParameters().Length)
                .FirstOrDefault();
            if (constructor == null)
            {
                throw new ActivationException("No usable constructor for " + type.FullName);
            }
            try
            {
                return constructor.Invoke(constructor.GetParameters().Select(p => Get(p.ParameterType)).ToArray());
            }
            catch (System.Reflection.TargetInvocationException ex)
            {
                throw new ActivationException("Error activating " + type.FullName, ex.InnerException);
            }
        }

        public void Dispose()
        {
        }
    }
}
