/*
 * Stand-in for UPNP.dll, the program's UPnP helper that talks to a router. Built as
 * libUPNP.so; DalbeBex.exe.config maps "UPNP.dll" to it. It plays one router on this
 * machine that grants every request. Entry points as UPnP/Processor.vb declares them:
 *   Version() As Integer                      -> 2 (Processor.IsDLLGood)
 *   MarshalInit(), StartUPNP(), StopUPNP(), ExitCallback()
 *   ReadCallback(Name As StringBuilder (Ansi), ByRef Params As IntPtr, ByRef ParamTypes As IntPtr,
 *                ByRef ParamCount As Integer)  blocks until a callback is queued
 *   AddPortMapping(Service As IntPtr, Port As UInt16, Protocol, LocalClient, Description As String)
 *   DeletePortMapping(Service As IntPtr, Port As UInt16, Protocol As String)
 *   GetExternalIPAddress(Service As IntPtr)
 * A callback names a public method of UPnP.Callbacks; Callback/Callback.vb decodes its
 * arguments: one type byte each, values packed with 1 = pointer as Int32 (4-aligned),
 * 4 = Int32 (4-aligned), 7 = NUL-terminated UTF-16 (2-aligned), alignment taken on the
 * address. The name "Marshal_Quit" (queued by ExitCallback) ends the reading loop.
 * Queued: DeviceDiscovered(Device, Service, ModelName, InterfaceToHost) once per StartUPNP;
 * PortMappingAdded/PortMappingDeleted(Service, 0, User) per request;
 * GotExternalIPAddress(Service, 0, User, address) with this machine's address.
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>
#include <unistd.h>
#include <netdb.h>
#include <arpa/inet.h>
#include <netinet/in.h>
#include <sys/socket.h>

#define EXPORT __attribute__((visibility("default")))

#define T_PTR 1
#define T_INT 4
#define T_STR 7
#define ROUTER_DEVICE 0x1001              /* the tokens standing for the router's pointers */
#define ROUTER_SERVICE 0x1002

typedef struct msg {
    struct msg *next;
    char name[64];
    unsigned char *params;                /* malloc'd, so its address is 16-aligned */
    size_t len, cap;
    unsigned char types[16];
    int32_t count;
} msg;

static pthread_mutex_t q_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t q_cond = PTHREAD_COND_INITIALIZER;
static msg *q_head, *q_tail;
static msg *q_current;                    /* handed out by the last ReadCallback, kept until the next */

static msg *msg_new(const char *name)
{
    msg *m = calloc(1, sizeof *m);
    if (!m) return NULL;
    strncpy(m->name, name, sizeof m->name - 1);
    return m;
}

static void *msg_room(msg *m, size_t align, size_t n)
{
    size_t at = (m->len + align - 1) / align * align;
    if (at + n > m->cap) {
        size_t cap = m->cap ? m->cap : 64;
        unsigned char *p;
        while (cap < at + n) cap *= 2;
        p = realloc(m->params, cap);
        if (!p) return NULL;
        memset(p + m->cap, 0, cap - m->cap);
        m->params = p;
        m->cap = cap;
    }
    m->len = at + n;
    return m->params + at;
}

static void msg_int(msg *m, unsigned char type, int32_t v)
{
    void *p = msg_room(m, 4, 4);
    if (!p || m->count >= (int32_t)sizeof m->types) return;
    memcpy(p, &v, 4);
    m->types[m->count++] = type;
}

/* ASCII text as UTF-16 with its terminator */
static void msg_str(msg *m, const char *s)
{
    size_t n = strlen(s), i;
    uint16_t *p = msg_room(m, 2, (n + 1) * 2);
    if (!p || m->count >= (int32_t)sizeof m->types) return;
    for (i = 0; i < n; i++) p[i] = (unsigned char)s[i];
    p[n] = 0;
    m->types[m->count++] = T_STR;
}

static void msg_free(msg *m)
{
    if (!m) return;
    free(m->params);
    free(m);
}

static void enqueue(msg *m)
{
    if (!m) return;
    pthread_mutex_lock(&q_lock);
    if (q_tail) q_tail->next = m; else q_head = m;
    q_tail = m;
    pthread_cond_signal(&q_cond);
    pthread_mutex_unlock(&q_lock);
}

/* The first non-loopback IPv4 address of the host name, else 127.0.0.1. */
static void local_address(char *out, size_t size)
{
    char host[256];
    struct addrinfo hints, *res = NULL, *ai;
    strncpy(out, "127.0.0.1", size);
    if (gethostname(host, sizeof host) != 0) return;
    host[sizeof host - 1] = 0;
    memset(&hints, 0, sizeof hints);
    hints.ai_family = AF_INET;
    hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(host, NULL, &hints, &res) != 0) return;
    for (ai = res; ai; ai = ai->ai_next) {
        struct in_addr a = ((struct sockaddr_in *)ai->ai_addr)->sin_addr;
        if ((ntohl(a.s_addr) >> 24) == 127) continue;
        inet_ntop(AF_INET, &a, out, (socklen_t)size);
        break;
    }
    freeaddrinfo(res);
}

EXPORT int32_t Version(void) { return 2; }

/* A fresh start: anything left from an earlier processor is dropped. */
EXPORT void MarshalInit(void)
{
    msg *m;
    pthread_mutex_lock(&q_lock);
    while ((m = q_head) != NULL) {
        q_head = m->next;
        msg_free(m);
    }
    q_tail = NULL;
    pthread_mutex_unlock(&q_lock);
}

EXPORT void ReadCallback(char *name, void **params, void **types, int32_t *count)
{
    msg *m;
    pthread_mutex_lock(&q_lock);
    while (!q_head) pthread_cond_wait(&q_cond, &q_lock);
    m = q_head;
    q_head = m->next;
    if (!q_head) q_tail = NULL;
    msg_free(q_current);                  /* the caller is done with the previous one */
    q_current = m;
    pthread_mutex_unlock(&q_lock);
    if (name) strcpy(name, m->name);      /* the VB buffer holds 256 characters */
    if (params) *params = m->params;
    if (types) *types = m->types;
    if (count) *count = m->count;
}

EXPORT void ExitCallback(void) { enqueue(msg_new("Marshal_Quit")); }

EXPORT void StartUPNP(void)
{
    char addr[INET_ADDRSTRLEN];
    msg *m = msg_new("DeviceDiscovered");
    if (!m) return;
    local_address(addr, sizeof addr);
    msg_int(m, T_PTR, ROUTER_DEVICE);
    msg_int(m, T_PTR, ROUTER_SERVICE);
    msg_str(m, "DalbeBex stand-in router");
    msg_str(m, addr);                     /* InterfaceToHost: this machine as the router sees it */
    enqueue(m);
}

EXPORT void StopUPNP(void) { }

static void mapping_reply(const char *name, void *service)
{
    msg *m = msg_new(name);
    if (!m) return;
    msg_int(m, T_PTR, (int32_t)(intptr_t)service);
    msg_int(m, T_INT, 0);                 /* error code: granted */
    msg_int(m, T_PTR, 0);                 /* user data */
    enqueue(m);
}

EXPORT void AddPortMapping(void *service, uint16_t port, const char *protocol,
                           const char *localClient, const char *description)
{
    (void)port; (void)protocol; (void)localClient; (void)description;
    mapping_reply("PortMappingAdded", service);
}

EXPORT void DeletePortMapping(void *service, uint16_t port, const char *protocol)
{
    (void)port; (void)protocol;
    mapping_reply("PortMappingDeleted", service);
}

EXPORT void GetExternalIPAddress(void *service)
{
    char addr[INET_ADDRSTRLEN];
    msg *m = msg_new("GotExternalIPAddress");
    if (!m) return;
    local_address(addr, sizeof addr);
    msg_int(m, T_PTR, (int32_t)(intptr_t)service);
    msg_int(m, T_INT, 0);
    msg_int(m, T_PTR, 0);
    msg_str(m, addr);
    enqueue(m);
}
