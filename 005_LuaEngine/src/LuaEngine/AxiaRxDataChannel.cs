using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace LuaEngine
{
    /// <summary>
    /// TCP client for an Axia node's control port. Each reply line becomes a ResponseObject; GPI
    /// and GPO lines also update the pin states kept per port, and CFG GPO lines the GPO
    /// subscriptions, which the engine's GetGPI, GetGPO and GetCFGGPO read.
    /// </summary>
    public class AxiaRxDataChannel : TcpRxClientDataChannel
    {
        public override string Type
        {
            get { return "axia"; }
        }

        public ConcurrentDictionary<int, GPIO> GPIs = new ConcurrentDictionary<int, GPIO>();
        public ConcurrentDictionary<int, GPIO> GPOs = new ConcurrentDictionary<int, GPIO>();
        public ConcurrentDictionary<int, GPOSubscription> GPOSubscriptions = new ConcurrentDictionary<int, GPOSubscription>();

        /// <summary>
        /// Returns one ResponseObject per line whose first word is a ResponseType name ("CFG GPO"
        /// counts as CFGGPO); other lines are skipped. GPI/GPO lines carry a GPIO, CFG GPO lines a
        /// GPOSubscription, the rest the text after the keyword. A line split across two reads is
        /// parsed as two partial lines.
        /// </summary>
        protected override object ParseData(byte[] buffer, int offset, int length)
        {
            string receivedText = Encoding.ASCII.GetString(buffer, offset, length);
            List<ResponseObject> response = new List<ResponseObject>();
            string[] lines = receivedText.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string line in lines)
            {
                string cleanedLine = line.Trim();
                string[] words = cleanedLine.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (words.Length == 0)
                    continue;

                if (words[0] == "CFG" && words.Length >= 3 && words[1] == "GPO")
                {
                    GPOSubscription subscription = ParseSubscription(words, cleanedLine);
                    GPOSubscriptions[subscription.LocalPort] = subscription;
                    response.Add(new ResponseObject() { TypeEnum = ResponseType.CFGGPO, Response = subscription });
                    continue;
                }

                if (!Enum.IsDefined(typeof(ResponseType), words[0]))
                    continue;
                ResponseType type = (ResponseType)Enum.Parse(typeof(ResponseType), words[0]);
                string rest = cleanedLine.Substring(words[0].Length).Trim();

                if ((type == ResponseType.GPI || type == ResponseType.GPO) && words.Length >= 3)
                {
                    // "GPI 3 hlhhh": port and pins are the two words after the keyword.
                    GPIO gpio = new GPIO(type == ResponseType.GPI, words[1] + " " + words[2]);
                    if (type == ResponseType.GPI)
                        GPIs[gpio.PORT] = gpio;
                    else
                        GPOs[gpio.PORT] = gpio;
                    response.Add(new ResponseObject() { TypeEnum = type, Response = gpio });
                }
                else
                {
                    response.Add(new ResponseObject() { TypeEnum = type, Response = rest });
                }
            }
            return response;
        }

        /// <summary>
        /// "CFG GPO 2 SRCA:\"239.192.1.2\"": the port, and the source address without quotes. A
        /// multicast IPv4 address or a bare Livewire channel number counts as multicast; an
        /// address with a node port ("10.0.0.5/3") is a unicast source.
        /// </summary>
        private static GPOSubscription ParseSubscription(string[] words, string line)
        {
            var subscription = new GPOSubscription() { LocalPort = int.Parse(words[2]), address = "" };
            Match m = Regex.Match(line, "SRCA:\"?([^\"\\s]*)\"?");
            if (m.Success)
                subscription.address = m.Groups[1].Value;

            if (IPAddress.TryParse(subscription.address, out IPAddress ip))
            {
                byte first = ip.GetAddressBytes()[0];
                subscription.isMulticast = first >= 224 && first <= 239;
            }
            else
            {
                subscription.isMulticast = subscription.address.Length > 0 && subscription.address.All(char.IsDigit);
            }
            return subscription;
        }
    }
}
