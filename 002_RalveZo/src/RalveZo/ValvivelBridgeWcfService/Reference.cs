namespace RalveZo.ValvivelBridgeWcfService {
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="ValvivelBridgeWcfService.IValvivelBridgeWcfService", CallbackContract=typeof(ValvivelBridgeWcfService.IValvivelBridgeWcfServiceCallback))]
    public interface IValvivelBridgeWcfService {
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/ProgressReport")]
        void ProgressReport();
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/ProgressReport")]
        System.Threading.Tasks.Task ProgressReportAsync();
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/NotifyAppConfigChanged")]
        void NotifyAppConfigChanged();
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/NotifyAppConfigChanged")]
        System.Threading.Tasks.Task NotifyAppConfigChangedAsync();
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/StatusListInitiated")]
        void StatusListInitiated();
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/StatusListInitiated")]
        System.Threading.Tasks.Task StatusListInitiatedAsync();
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public interface IValvivelBridgeWcfServiceCallback {
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/LogWrite")]
        void LogWrite(string Type, string Message);
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/SetStatusSites")]
        void SetStatusSites(global::ValvivelBridgeWcfService.AppStatusSite[] appStatusSites);
        
        [System.ServiceModel.OperationContractAttribute(IsOneWay=true, Action="http://tempuri.org/IValvivelBridgeWcfService/UpdateStatusSite")]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(global::ValvivelBridgeWcfService.AppStatusSite[]))]
        [System.ServiceModel.ServiceKnownTypeAttribute(typeof(global::ValvivelBridgeWcfService.AppStatusSite))]
        void UpdateStatusSite(int Index, string PropertyName, object ItemValue, bool Increment);
    }
}
