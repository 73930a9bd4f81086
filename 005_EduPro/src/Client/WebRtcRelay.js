// The agent's WebRTC relay page: holds one peer connection and data channel per connection id. The agent calls
// createConnection, createOffer, useAnswer and sendData (registered with the bound "edpro" object) and is told of
// the offer, the open and closed channel and errors; data from the peer is posted to http://message/.
var connections = {};

function report(messageId) {
    return function (error) { edpro.handleError(messageId, String(error)); };
}

function createConnection(connectionId, iceServers, messageId) {
    var peer = new RTCPeerConnection({ iceServers: (JSON.parse(iceServers) || []).map(function (url) { return { urls: url }; }) });
    var channel = peer.createDataChannel("edpro", { ordered: true });
    var connection = { peer: peer, channel: channel, messageId: messageId };
    channel.binaryType = "arraybuffer";
    channel.onopen = function () { edpro.onDataChannelOpen(connection.messageId, connectionId); };
    channel.onclose = function () {
        delete connections[connectionId];
        edpro.onDataChannelClosed(connectionId);
    };
    channel.onmessage = function (event) {
        var request = new XMLHttpRequest();
        request.open("POST", "http://message/");
        request.send(event.data);
    };
    connections[connectionId] = connection;
}

function iceGatheringComplete(peer) {
    return new Promise(function (resolve) {
        if (peer.iceGatheringState === "complete") return resolve();
        peer.onicegatheringstatechange = function () {
            if (peer.iceGatheringState === "complete") resolve();
        };
    });
}

function createOffer(connectionId, messageId) {
    var connection = connections[connectionId];
    if (!connection) return report(messageId)("Unknown connection " + connectionId);
    connection.peer.createOffer()
        .then(function (offer) { return connection.peer.setLocalDescription(offer); })
        .then(function () { return iceGatheringComplete(connection.peer); })
        .then(function () { edpro.sdpOfferCreated(messageId, connection.peer.localDescription.sdp); })
        .catch(report(messageId));
}

function useAnswer(connectionId, answer, messageId) {
    var connection = connections[connectionId];
    if (!connection) return report(messageId)("Unknown connection " + connectionId);
    connection.messageId = messageId;
    connection.peer.setRemoteDescription({ type: "answer", sdp: answer })
        .then(function () { edpro.remoteDescriptionSuccess(messageId); })
        .catch(report(messageId));
}

function sendData(connectionId, data) {
    var connection = connections[connectionId];
    if (connection && connection.channel.readyState === "open") connection.channel.send(new Uint8Array(data));
}

edpro.registerFunction("createConnection", createConnection);
edpro.registerFunction("createOffer", createOffer);
edpro.registerFunction("useAnswer", useAnswer);
edpro.registerFunction("sendData", sendData);
