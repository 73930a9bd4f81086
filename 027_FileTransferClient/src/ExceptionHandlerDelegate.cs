/*
 * Declares the callback type Client and Server use to pass caught exceptions to their callers.
 */
using System;
using FileTransferServer;
using FileTransferClient;
using FileTransferDll;
using System.Net.Sockets;

public delegate void ExceptionHandlerDelegate(Exception ex);
