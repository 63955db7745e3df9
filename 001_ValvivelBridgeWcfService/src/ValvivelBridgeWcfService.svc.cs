/*
 * Runs a duplex WCF service whose one-way operations let a client register its callback channel,
 * report configuration changes and mark its status list as set up. One service instance serves
 * every call. ProgressReport stores the caller's callback channel in a static field so other code
 * can push log lines and site status back through it, and raises a flag that StatusListInitiated
 * later clears. A service behavior attached when the host applies dispatch behaviors puts one
 * error handler on every channel dispatcher.
 */
namespace ValvivelBridgeWcfService
{
    using System;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.ServiceModel.Dispatcher;
    using System.ServiceModel.Configuration;
    using System.ServiceModel.Description;
    using System.Collections.ObjectModel;
    using System.Runtime.Serialization;

    public delegate void AppConfigChangeDelegate(object sender);

    internal class GlobalErrorHandler : IErrorHandler
    {
        public bool HandleError(Exception error)
        {
            return true; // Returning true signifies that we handled the fault
        }

        public void ProvideFault(Exception error, MessageVersion version, ref Message fault)
        {
            // FaultException and its generic subclasses pass through unchanged; any other
            // exception becomes a fault carrying only a fixed generic message.
            if (error is FaultException) { }
            else
            {
                FaultException ex = new FaultException("A generic service error occurred");
                var mf = ex.CreateMessageFault();
                fault = Message.CreateMessage(version, mf, null);
            }
        }
    }

    internal class GlobalErrorHandlerBehaviorAttribute : Attribute, IServiceBehavior
    {
        /// <summary>
        /// Must name a type with a public parameterless constructor that implements IErrorHandler,
        /// or creation or the cast fails while the host applies behaviors.
        /// </summary>
        private readonly Type errorHandlerType;

        public GlobalErrorHandlerBehaviorAttribute(Type errorHandlerType)
        {
            this.errorHandlerType = errorHandlerType;
        }

        public void Validate(ServiceDescription serviceDescription, ServiceHostBase serviceHostBase)
        { }

        public void AddBindingParameters(ServiceDescription serviceDescription, ServiceHostBase serviceHostBase,
            Collection<ServiceEndpoint> endpoints, BindingParameterCollection bindingParameters)
        { }

        public void ApplyDispatchBehavior(ServiceDescription serviceDescription, ServiceHostBase serviceHostBase)
        {
            IErrorHandler errorHandler;

            // One handler instance is created and shared by all dispatchers.
            errorHandler = (IErrorHandler)Activator.CreateInstance(errorHandlerType);

            foreach (ChannelDispatcherBase channelDispatcherBase in serviceHostBase.ChannelDispatchers)
            {
                // Dispatchers that are not ChannelDispatcher come back null from the cast and are
                // skipped.
                ChannelDispatcher channelDispatcher = channelDispatcherBase as ChannelDispatcher;
                channelDispatcher?.ErrorHandlers.Add(errorHandler);
            }
        }
    }

    /// <summary>
    /// Setting CallbackContract makes the contract duplex, so it needs a binding that supports
    /// callbacks.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IValvivelBridgeWcfServiceCallback))]
    public interface IValvivelBridgeWcfService
    {
        [OperationContract(IsOneWay = true)]
        void ProgressReport();

        [OperationContract(IsOneWay = true)]
        void NotifyAppConfigChanged();

        [OperationContract(IsOneWay = true)]
        void StatusListInitiated();
    }

    public interface IValvivelBridgeWcfServiceCallback
    {
        [OperationContract(IsOneWay = true)]
        void LogWrite(string Type, string Message);

        [OperationContract(IsOneWay = true)]
        void SetStatusSites(AppStatusSite[] appStatusSites);

        [OperationContract(IsOneWay = true)]
        void UpdateStatusSite(int Index, string PropertyName, object ItemValue, bool Increment);
    }

    /// <summary>
    /// The Order values fix the order in which members are serialized.
    /// </summary>
    [DataContract]
    public class AppStatusSite
    {
        [DataMember(Order = 0)]
        public string SiteCode { get; set; }
        [DataMember(Order = 1)]
        public string SiteName { get; set; }
        [DataMember(Order = 2)]
        public string State { get; set; }
        [DataMember(Order = 3)]
        public int RecordCount { get; set; }
        [DataMember(Order = 4)]
        public int ErrorCount { get; set; }
        [DataMember(Order = 5)]
        public DateTime LastProcessTime { get; set; }
    }

    [GlobalErrorHandlerBehavior(typeof(GlobalErrorHandler))]
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)] 
    public class ValvivelBridgeWcfService : IValvivelBridgeWcfService
    {
        /// <summary>
        /// Invoked with the service as sender; when unset, NotifyAppConfigChanged does nothing.
        /// </summary>
        public AppConfigChangeDelegate NotifyAppConfigChange { get; set; }

        /// <summary>
        /// Each ProgressReport call overwrites this, so it holds the most recent caller's channel
        /// only.
        /// </summary>
        public static IValvivelBridgeWcfServiceCallback Callback;

        /// <summary>
        /// True after ProgressReport until StatusListInitiated is called.
        /// </summary>
        public static bool StatusListNotInitiated;

        public void ProgressReport()
        {
            // OperationContext.Current is only available while an operation is running.
            Callback = OperationContext.Current.GetCallbackChannel<IValvivelBridgeWcfServiceCallback>();   
            StatusListNotInitiated = true;
        }

        public void NotifyAppConfigChanged()
        {
            try
            {
                // Handler exceptions are swallowed, and because the call is one-way the client
                // gets no reply either way.
                NotifyAppConfigChange?.Invoke(this);
            }
            catch { }
        }

        public void StatusListInitiated()
        {
            StatusListNotInitiated = false;
        }
    }
}
