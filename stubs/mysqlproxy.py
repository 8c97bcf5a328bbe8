#!/usr/bin/python3
# STAND-IN for the live-results server under the name results.example, which the code reaches with three
# root passwords (YOUR_PASSWORD, <password>, YOUR_DB_PASSWORD): MySql.Data follows only one authentication
# switch, so no MariaDB account can take three. This relay listens on results.example's address and
# connects to MariaDB from 127.0.0.6, whose root account takes <password>. It checks the client's
# mysql_native_password answer against the three passwords and, when one fits, answers MariaDB's
# challenge with <password>; any other answer goes on unchanged and MariaDB refuses it. A client that
# asks for TLS gets it from the relay (with MariaDB's certificate), and the relay asks MariaDB for TLS in
# turn, then reads the login inside it. After the login it copies bytes.
# Usage: mysqlproxy.py LISTEN_ADDRESS SOURCE_ADDRESS CERT KEY
import asyncio
import hashlib
import socket
import ssl
import sys

ACCEPTED = [b'YOUR_PASSWORD', b'<password>', b'YOUR_DB_PASSWORD']
FORWARD = b'<password>'
CLIENT_SSL, CLIENT_SECURE_CONNECTION, CLIENT_PLUGIN_AUTH_LENENC = 0x800, 0x8000, 0x200000


def native(password, salt):
    h1 = hashlib.sha1(password).digest()
    h3 = hashlib.sha1(salt + hashlib.sha1(h1).digest()).digest()
    return bytes(a ^ b for a, b in zip(h1, h3))


def salt_of(greeting):
    p = greeting.index(b'\0', 1) + 1 + 4           # protocol version, server version, connection id
    part1 = greeting[p:p + 8]
    p += 8 + 1 + 2 + 1 + 2 + 2                     # filler, capabilities, charset, status, capabilities
    length = greeting[p]
    p += 1 + 10
    return part1 + greeting[p:p + max(13, length - 8)][:12]


def rewrite(answer, salt):
    caps = int.from_bytes(answer[:4], 'little')
    p = answer.index(b'\0', 32) + 1                # after the fixed part and the user name
    if not caps & (CLIENT_SECURE_CONNECTION | CLIENT_PLUGIN_AUTH_LENENC) or answer[p] != 20:
        return answer
    if any(answer[p + 1:p + 21] == native(pw, salt) for pw in ACCEPTED):
        return answer[:p + 1] + native(FORWARD, salt) + answer[p + 21:]
    return answer


async def packet(reader):
    header = await reader.readexactly(4)
    return header, await reader.readexactly(int.from_bytes(header[:3], 'little'))


async def copy(reader, writer):
    try:
        while True:
            data = await reader.read(65536)
            if not data:
                break
            writer.write(data)
            await writer.drain()
    except (ConnectionError, asyncio.IncompleteReadError):
        pass
    finally:
        writer.close()


async def received(sock, size):
    """Reads exactly size bytes from a raw socket and nothing beyond, so that a TLS handshake that follows
    stays in the socket for the TLS layer."""
    data = b''
    while len(data) < size:
        chunk = await asyncio.get_running_loop().sock_recv(sock, size - len(data))
        if not chunk:
            raise ConnectionError
        data += chunk
    return data


async def streams(sock, tls=None):
    loop = asyncio.get_running_loop()
    reader = asyncio.StreamReader()
    protocol = asyncio.StreamReaderProtocol(reader)
    transport, _ = await loop.connect_accepted_socket(lambda: protocol, sock, ssl=tls)
    return reader, asyncio.StreamWriter(transport, protocol, reader, loop)


async def serve(client, source, tls):
    loop = asyncio.get_running_loop()
    sock = socket.socket()
    sock.bind((source, 0))
    sock.setblocking(False)
    try:
        await loop.sock_connect(sock, ('127.0.0.1', 3306))
        server_reader, server_writer = await asyncio.open_connection(sock=sock)
        header, greeting = await packet(server_reader)
        await loop.sock_sendall(client, header + greeting)
        header = await received(client, 4)
        answer = await received(client, int.from_bytes(header[:3], 'little'))
        caps = int.from_bytes(answer[:4], 'little')
        if caps & CLIENT_SSL and len(answer) == 32:
            server_writer.write(header + answer)
            await server_writer.drain()
            insecure = ssl.create_default_context()
            insecure.check_hostname, insecure.verify_mode = False, ssl.CERT_NONE
            await server_writer.start_tls(insecure)
            client_reader, client_writer = await streams(client, tls)
            header, answer = await packet(client_reader)
        else:
            client_reader, client_writer = await streams(client)
        server_writer.write(header + rewrite(answer, salt_of(greeting)))
        await asyncio.gather(copy(client_reader, server_writer), copy(server_reader, client_writer))
    except (ConnectionError, asyncio.IncompleteReadError, ValueError, IndexError, ssl.SSLError):
        client.close()


async def main(listen, source, cert, key):
    tls = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
    tls.load_cert_chain(cert, key)
    listener = socket.create_server((listen, 3306))
    listener.setblocking(False)
    tasks = set()
    while True:
        client, _ = await asyncio.get_running_loop().sock_accept(listener)
        task = asyncio.create_task(serve(client, source, tls))
        tasks.add(task)
        task.add_done_callback(tasks.discard)


if __name__ == '__main__':
    asyncio.run(main(*sys.argv[1:5]))
