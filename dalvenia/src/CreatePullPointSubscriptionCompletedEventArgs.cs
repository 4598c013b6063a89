namespace dalvenia
{
using System;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using System.Xml;

    /// <remarks/>
[System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")]
[System.ComponentModel.DesignerCategoryAttribute("code")]
public class CreatePullPointSubscriptionCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs
{
        
    private object[] results;
        
    public CreatePullPointSubscriptionCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
            base(exception, cancelled, userState)
    {
        this.results = results;
    }
        
    /// <remarks/>
    public EndpointReferenceType Result
    {
        get
        {
        RaiseExceptionIfNecessary();
        return ((EndpointReferenceType)(this.results[0]));
        }
    }
        
    /// <remarks/>
    public System.Xml.XmlElement[] Any
    {
        get
        {
        RaiseExceptionIfNecessary();
        return ((System.Xml.XmlElement[])(this.results[1]));
        }
    }
        
    /// <remarks/>
    public System.DateTime CurrentTime
    {
        get
        {
        RaiseExceptionIfNecessary();
        return ((System.DateTime)(this.results[2]));
        }
    }
        
    /// <remarks/>
    public System.Nullable<System.DateTime> TerminationTime
    {
        get
        {
        RaiseExceptionIfNecessary();
        return ((System.Nullable<System.DateTime>)(this.results[3]));
        }
    }
}
}
