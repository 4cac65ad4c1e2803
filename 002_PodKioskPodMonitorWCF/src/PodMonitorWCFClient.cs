namespace PodKiosk.PodMonitorWCF {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class PodMonitorWCFClient : System.ServiceModel.ClientBase<PodKiosk.PodMonitorWCF.IPodMonitorWCF>, PodKiosk.PodMonitorWCF.IPodMonitorWCF {
        
        public PodMonitorWCFClient() {
        }
        
        public PodMonitorWCFClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public PodMonitorWCFClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public PodMonitorWCFClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public PodMonitorWCFClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public bool StopHardwareDisabler(bool StopDisabler) {
            return base.Channel.StopHardwareDisabler(StopDisabler);
        }
        
        public bool ShellCheckIn() {
            return base.Channel.ShellCheckIn();
        }
        
        public bool ShellDisableTouch(bool setDisabled) {
            return base.Channel.ShellDisableTouch(setDisabled);
        }
        
        public bool ShellLoaded() {
            return base.Channel.ShellLoaded();
        }
        
        public bool ShellBrowserLoaded() {
            return base.Channel.ShellBrowserLoaded();
        }
        
        public bool TabletMonitorIsOff(bool flag) {
            return base.Channel.TabletMonitorIsOff(flag);
        }
        
        public bool DisableUpdateService() {
            return base.Channel.DisableUpdateService();
        }
        
        public void EnableIE() {
            base.Channel.EnableIE();
        }
        
        public void DisableIE() {
            base.Channel.DisableIE();
        }
        
        public bool CheckNetworkStatus(System.Guid KioskGuid, string[] websites) {
            return base.Channel.CheckNetworkStatus(KioskGuid, websites);
        }
        
        public float GetTemperature() {
            return base.Channel.GetTemperature();
        }
    }
}
