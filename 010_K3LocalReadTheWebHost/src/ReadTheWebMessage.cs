using System;
using System.Collections.Generic;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace K3LocalReadTheWebHost
{
    /// <summary>
    /// One JSON message between the extension, this host and K3:
    /// {"action": "...", "messageId": "...", "data": {...}, "error": {"code": n, "message": "..."}} for
    /// requests and their replies, {"eventId": "...", "data": {...}} for K3's events.
    /// </summary>
    internal class ReadTheWebMessage
    {
        private readonly JObject _json;

        public ReadTheWebMessage(string text)
        {
            try
            {
                _json = JObject.Parse((text ?? string.Empty).TrimEnd('\0'));
            }
            catch (JsonException e)
            {
                _json = new JObject();
                SetError((int)RtwErrorCode.INVALID_MESSAGE, "The message is not valid JSON: " + e.Message);
            }
        }

        public string action => (string)_json["action"] ?? string.Empty;
        public string messageId => (string)_json["messageId"] ?? string.Empty;
        public string eventId => (string)_json["eventId"] ?? string.Empty;

        public MessageAction messageAction => Enum.TryParse(action, out MessageAction value) ? value : MessageAction.Unknown;
        public MessageEvent messageEvent => Enum.TryParse(eventId, out MessageEvent value) ? value : MessageEvent.Unknown;

        public int ErrorCode => (int?)_json["error"]?["code"] ?? (int)RtwErrorCode.NO_ERROR;
        public string ErrorMessage => (string)_json["error"]?["message"] ?? string.Empty;
        public bool HasError => ErrorCode != (int)RtwErrorCode.NO_ERROR;

        /// <summary>
        /// A request needs a known action and a messageId; anything else must be a known event.
        /// </summary>
        public bool ValidateMessage()
        {
            if (HasError)
                return false;

            if (messageAction != MessageAction.Unknown)
            {
                if (string.IsNullOrEmpty(messageId))
                    SetError((int)RtwErrorCode.INVALID_MESSAGE, string.Format("The '{0}' request has no messageId.", action));
            }
            else if (messageEvent == MessageEvent.Unknown)
            {
                SetError((int)RtwErrorCode.INVALID_MESSAGE, string.Format("Unknown action '{0}' or event '{1}'.", action, eventId));
            }
            return !HasError;
        }

        /// <summary>A code of NO_ERROR clears the error.</summary>
        public void SetError(int errorCode, string errorMessage)
        {
            if (errorCode == (int)RtwErrorCode.NO_ERROR)
                _json.Remove("error");
            else
                _json["error"] = new JObject { ["code"] = errorCode, ["message"] = errorMessage };
        }

        public void SetData(object data)
        {
            _json["data"] = JToken.FromObject(data);
        }

        /// <summary>Returns the named field of the message's data, or null.</summary>
        public JToken GetRequestDataField(string name)
        {
            return (_json["data"] as JObject)?[name];
        }

        /// <summary>The user's password is never sent back to the extension.</summary>
        public void CleanMessageForWebExtensionResponse()
        {
            (_json["data"] as JObject)?.Remove("password");
        }

        public string ToLogString()
        {
            var copy = (JObject)_json.DeepClone();
            if (copy["data"] is JObject data && data["password"] != null)
                data["password"] = "****";
            return copy.ToString(Formatting.None);
        }

        public override string ToString()
        {
            return _json.ToString(Formatting.None);
        }

        /// <summary>
        /// The message itself when its UTF-8 form fits in maxSize bytes. Otherwise its JSON text is
        /// cut into pieces, each sent as {"action", "messageId", "chunkIndex", "chunkCount",
        /// "chunkData"} of at most maxSize bytes in all; the extension joins the chunkData values in
        /// order.
        /// </summary>
        public List<JObject> GeneratedChunkedResponse(int maxSize)
        {
            string text = ToString();
            if (Encoding.UTF8.GetByteCount(text) <= maxSize)
                return new List<JObject> { _json };

            // Each piece leaves room for its chunk's other fields (counted at the largest index a
            // piece of one character could reach).
            int pieceLimit = maxSize - Encoding.UTF8.GetByteCount(Chunk(text.Length, text.Length, string.Empty).ToString(Formatting.None));
            var pieces = new List<string>();
            var piece = new StringBuilder();
            int pieceSize = 0;
            for (int i = 0; i < text.Length; i++)
            {
                string unit = char.IsHighSurrogate(text[i]) && i + 1 < text.Length ? text.Substring(i++, 2) : text[i].ToString();
                int size = Encoding.UTF8.GetByteCount(JsonConvert.ToString(unit)) - 2;
                if (pieceSize + size > pieceLimit)
                {
                    pieces.Add(piece.ToString());
                    piece.Clear();
                    pieceSize = 0;
                }
                piece.Append(unit);
                pieceSize += size;
            }
            pieces.Add(piece.ToString());

            var chunks = new List<JObject>();
            for (int i = 0; i < pieces.Count; i++)
                chunks.Add(Chunk(i, pieces.Count, pieces[i]));
            return chunks;
        }

        private JObject Chunk(int index, int count, string data)
        {
            return new JObject
            {
                ["action"] = action,
                ["messageId"] = messageId,
                ["chunkIndex"] = index,
                ["chunkCount"] = count,
                ["chunkData"] = data
            };
        }
    }
}
