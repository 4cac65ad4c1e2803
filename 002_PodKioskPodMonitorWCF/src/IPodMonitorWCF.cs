namespace PodKiosk.PodMonitorWCF {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="PodMonitorWCF.IPodMonitorWCF")]
    public interface IPodMonitorWCF {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/StopHardwareDisabler", ReplyAction="http://tempuri.org/IPodMonitorWCF/StopHardwareDisablerResponse")]
        bool StopHardwareDisabler(bool StopDisabler);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/ShellCheckIn", ReplyAction="http://tempuri.org/IPodMonitorWCF/ShellCheckInResponse")]
        bool ShellCheckIn();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/ShellDisableTouch", ReplyAction="http://tempuri.org/IPodMonitorWCF/ShellDisableTouchResponse")]
        bool ShellDisableTouch(bool setDisabled);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/ShellLoaded", ReplyAction="http://tempuri.org/IPodMonitorWCF/ShellLoadedResponse")]
        bool ShellLoaded();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/ShellBrowserLoaded", ReplyAction="http://tempuri.org/IPodMonitorWCF/ShellBrowserLoadedResponse")]
        bool ShellBrowserLoaded();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/TabletMonitorIsOff", ReplyAction="http://tempuri.org/IPodMonitorWCF/TabletMonitorIsOffResponse")]
        bool TabletMonitorIsOff(bool flag);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/DisableUpdateService", ReplyAction="http://tempuri.org/IPodMonitorWCF/DisableUpdateServiceResponse")]
        bool DisableUpdateService();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/EnableIE", ReplyAction="http://tempuri.org/IPodMonitorWCF/EnableIEResponse")]
        void EnableIE();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/DisableIE", ReplyAction="http://tempuri.org/IPodMonitorWCF/DisableIEResponse")]
        void DisableIE();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/CheckNetworkStatus", ReplyAction="http://tempuri.org/IPodMonitorWCF/CheckNetworkStatusResponse")]
        bool CheckNetworkStatus(System.Guid KioskGuid, string[] websites);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IPodMonitorWCF/GetTemperature", ReplyAction="http://tempuri.org/IPodMonitorWCF/GetTemperatureResponse")]
        float GetTemperature();
    }
}
