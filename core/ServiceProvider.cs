using System;
using System.Collections.Generic;

namespace OBRIVIA
{
    /// <summary>The services the host registers at start (ICurrent, ISignalRProvider, ...).</summary>
    public class ServiceProvider : IServiceProvider
    {
        public static ServiceProvider Provider { get; } = new ServiceProvider();

        private readonly Dictionary<Type, object> services = new Dictionary<Type, object>();

        public void AddService(Type serviceType, object service)
        {
            lock (services) { services[serviceType] = service; }
        }

        public object GetService(Type serviceType)
        {
            lock (services) { return services.TryGetValue(serviceType, out var service) ? service : null; }
        }
    }

    /// <summary>The current request as the processes see it.</summary>
    public interface ICurrent
    {
        string MapPath(string path);
        string BaseUrl { get; }
        string FullUrl { get; }
        /// <summary>The request's address, as the browser asked for it.</summary>
        string AbsoluteUri { get; }
        bool IsMockContext { get; }
        object LGetValue(string key);
        /// <summary>The address and browser the request came from.</summary>
        string UserIp { get; }
        string UserBrowser { get; }
        string LGetCurrentProduct();
        /// <summary>Checks the licence value kept in the file at that path; throws when it does not hold.</summary>
        void lCheckValue(string path);
    }
}
