/*
 * Finds the executable's configuration through the location of this assembly, looks for a "dnetxa"
 * section inside the "IBM.WMQ" section group, and parses that section's raw XML as name/value
 * pairs. Each recognised key is copied into a Hashtable under the lower-camel name that MQMonitor
 * uses. A missing group, a missing section or a section with no keys yields an empty table, and
 * callers read an empty table as "no config settings". Any key that is not recognised aborts the
 * read with an exception that names the key.
 */
using System;
using System.IO;
using System.Configuration;
using System.Configuration.Assemblies;
using System.Xml;
using System.Reflection;
using System.Collections;
using System.Collections.Specialized;

namespace IBM.WMQ.Nmqi
{
  // Reads the connection parameters for the XA monitor from the "dnetxa" section
  // of the "IBM.WMQ" section group in the application's config file.
  internal class MQDnetAppConfigReader
  {
    private const string sccsid = "@(#) MQMBID sn=p931-L221006.DE su=_dnSbd0V_Ee2dRqwBk3Fcvg pn=basedotnet/xamonitor/MQDnetAppConfigReader.cs";

    /// <summary>
    /// Returns the path of the assembly that holds this class, so OpenExeConfiguration opens the
    /// .config file that sits beside that assembly.
    /// </summary>
    private String GetExePath()
    {
      Assembly dotnetAssembly = Assembly.GetAssembly(this.GetType());
      return dotnetAssembly.Location;
    }

    // Returns the connection settings found in the config file
    internal static Hashtable ReadFromAppConfig()
    {
      // Stays null when no "dnetxa" section exists, which sends control to the early return after
      // the loop.
      NameValueCollection nvc = null;

      // Read the config file
      Configuration config = ConfigurationManager.OpenExeConfiguration(new MQDnetAppConfigReader().GetExePath());

      Hashtable properties = new Hashtable();

      // Obtain a reference to the connection settings section
      ConfigurationSectionGroup sectionGroup = config.GetSectionGroup("IBM.WMQ");

      // A config file without the "IBM.WMQ" group is not an error: an empty table comes back.
      if (sectionGroup == null)
        return properties;

      foreach (ConfigurationSection node in sectionGroup.Sections)
      {
        // Only the first section named "dnetxa" is read, because the break ends the search there.
        if (node.SectionInformation.Name == "dnetxa")
        {
          string s = node.SectionInformation.GetRawXml();
          XmlDocument document = new XmlDocument();
          document.Load(new StringReader(s));
          // NameValueSectionHandler turns the add/remove/clear children of the section element
          // into a NameValueCollection. The section is reloaded from its raw XML so that it can be
          // read this way.
          NameValueSectionHandler handler = new NameValueSectionHandler();
          nvc = (NameValueCollection)handler.Create(null, null, document.DocumentElement);
          break;
        }
      }

      if (nvc == null)
        return properties;

      try
      {
        String[] keys = null;

        // If the section has no keys, the empty table is returned.
        if (nvc.HasKeys())
        {
          keys = nvc.AllKeys;

          foreach (string key in keys)
          {
            // Get the key/value pair
            string[] val = nvc.GetValues(key);

            // Keys are matched case-sensitively and renamed, for example "ChannelName" becomes
            // "channelName". AllKeys holds distinct keys, so the Add calls below never collide.
            switch (key)
            {
              case "ChannelName":

                // Only the first value of a key is used, and an empty value is skipped as if the
                // key were absent. For example, ChannelName="" leaves "channelName" out of the
                // table.
                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("channelName", val[0]);
                break;
              case "ConnectionName":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("connectionName", val[0]);
                break;

              case "QueueManagerName":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("queueManagerName", val[0]);
                break;

              case "UserId":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("userId", val[0]);
                break;

              case "SecurityExit":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("securityExit", val[0]);
                break;


              case "SecurityExitUserData":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("securityExitUserData", val[0]);
                break;


              case "SSLKeyRepository":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("sslKeyRepository", val[0]);
                break;

              case "SSLPeerName":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("sslPeerName", val[0]);
                break;


              case "SSLCipherSpec":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("sslCipherSpec", val[0]);
                break;


              case "SSLKeyResetCount":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("sslKeyResetCount", val[0]);
                break;

              case "SSLCertRevocationCheck":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("sslCertRevocationCheck", val[0]);
                break;

              case "CertificateLabel":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("certificateLabel", val[0]);
                break;

              case "OutboundSNI":

                if ((val != null) && (val[0] != null) && (val[0].Length > 0))
                  properties.Add("outboundSNI", val[0]);
                break;

              // Any other name, including a case variant such as "channelname", stops the whole
              // read and passes the key as the message insert.
              default:
                // Unrecognised key
                throw new WmqDotnetXAMonitorException(MQDotnetXAMonitorTools.xadmRC_UNEXPECTED_CMD_LINE_OPT, key);
            }

          } // for each key
        } // if haskeys

      }
      catch (Exception)
      {
        throw;
      }

      return properties;
    } // ReadFromAppConfig
  } // class : MQDnetAppConfigReader
} // namespace
