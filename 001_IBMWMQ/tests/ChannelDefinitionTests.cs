/*
 * Checks that channel definitions in the JSON shape of MQSC DISPLAY CHANNEL deserialise into the
 * JSON channel classes with their nested exits, compression and connection sections. It also
 * checks that absent fields come back with defaults and that the array sorts by channel name.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Json;
using System.Text;
using IBM.WMQ;
using Xunit;

namespace IBM.WMQ.Tests
{
    public class ChannelDefinitionTests
    {
        /// <summary>
        /// ZETA comes first and sets most sections explicitly, while ALPHA gives only an empty
        /// connectionManagement object, so the sort at the end has to reorder them.
        /// </summary>
        private const string Json = @"{""channel"":[
 {""name"":""ZETA.SVRCONN"",""type"":""clientConnection"",
  ""general"":{""description"":""second"",""maximumMessageLength"":4194304},
  ""exits"":{""send"":[{""name"":""exits(Send)"",""userData"":""abc""}],""security"":{""name"":""sec(Check)""}},
  ""compression"":{""header"":[""none""],""message"":[""zlibfast"",""none""]},
  ""connectionManagement"":{""sharingConversations"":1,""heartbeatInterval"":0},
  ""clientConnection"":{""connection"":[{""host"":""localhost"",""port"":1414}],""queueManager"":""QM1""}},
 {""name"":""ALPHA.SVRCONN"",""type"":""clientConnection"",""connectionManagement"":{}}
]}";

        [Fact]
        public void ChannelDefinitionsDeserialiseWithDefaultsAndSortByName()
        {
            var serializer = new DataContractJsonSerializer(typeof(JSONChannelArray));
            var array = (JSONChannelArray)serializer.ReadObject(new MemoryStream(Encoding.UTF8.GetBytes(Json)));

            JSONChannel zeta = array.channel[0];
            Assert.Equal(1, zeta.connectionManagement.sharingConversations);
            Assert.Equal(0, zeta.connectionManagement.heartbeatInterval);
            // keepAliveInterval and defaultReconnect are absent from ZETA's JSON, so these are
            // defaults, whereas the explicit heartbeatInterval 0 above beats the default 300
            // asserted for ALPHA.
            Assert.Equal(-1, zeta.connectionManagement.keepAliveInterval);
            Assert.Equal("no", zeta.connectionManagement.defaultReconnect);
            Assert.Equal("exits(Send)", zeta.exits.send[0].name);
            Assert.Equal("abc", zeta.exits.send[0].userData);
            Assert.Equal("sec(Check)", zeta.exits.security.name);
            Assert.Equal("second", zeta.general.description);
            Assert.Equal(4194304, zeta.general.maximumMessageLength);
            Assert.Equal(new[] { "zlibfast", "none" }, zeta.compression.message);
            Assert.Equal(1414, zeta.clientConnection.connection[0].port);

            JSONChannelConnectionManagement defaults = array.channel[1].connectionManagement;
            // ALPHA's empty object still yields populated fields, for example sharingConversations
            // 10 where ZETA's explicit 1 was kept.
            Assert.Equal(10, defaults.sharingConversations);
            Assert.Equal(0, defaults.clientWeight);
            Assert.Equal("preferred", defaults.affinity);
            Assert.Equal(0, defaults.disconnectInterval);
            Assert.Equal(300, defaults.heartbeatInterval);

            // The deserialised object itself is passed as the comparer; ALPHA then precedes ZETA,
            // the reverse of document order.
            Array.Sort(array.channel, array);
            Assert.Equal("ALPHA.SVRCONN", array.channel[0].name);
            Assert.Equal("ZETA.SVRCONN", array.channel[1].name);
        }
    }
}
