/*
 * Registers one handler per command string; each handler receives a string argument and an
 * IClientResponseTransmitter to reply through.
 */
using System;

namespace EduPro.Client
{
    public interface IClientRequestPump
    {
        /// <summary>
        /// Use this together with IClientRequestHandler.AddHandlersTo, which passes the pump to
        /// each handler.
        /// </summary>
        void AddRequestHandler(string command, Action<string, IClientResponseTransmitter> handler);
    }
}
