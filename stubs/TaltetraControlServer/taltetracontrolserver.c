/* Stand-in for TaltetraControlServer.dll, the product's native remote-control library. Of it the agent calls only
   RSDoSecretHandshake, which on Windows agrees the session's AES key with the desktop sender on the accepted
   socket. Its wire exchange is the native library's own and is not reproduced: the stand-in checks that the
   handle is a connected stream socket and that a key and IV were given, and answers whether the handshake could
   take place. */
#include <stdint.h>
#include <sys/socket.h>

int RSDoSecretHandshake(intptr_t socket_handle, const unsigned char *aes_key, const unsigned char *aes_iv)
{
    int type = 0;
    socklen_t length = sizeof(type);
    struct sockaddr_storage peer;
    socklen_t peer_length = sizeof(peer);
    if (aes_key == 0 || aes_iv == 0)
        return 0;
    if (getsockopt((int)socket_handle, SOL_SOCKET, SO_TYPE, &type, &length) != 0 || type != SOCK_STREAM)
        return 0;
    return getpeername((int)socket_handle, (struct sockaddr *)&peer, &peer_length) == 0;
}
