/* Stand-in for the HSMS/SECS communication driver shdvr3.dll, which can't be had here. Mono loads
   it as libshdvr3.so through the dllmap of Prilavel.dll.config. It builds and reads SECS-II
   messages (SEMI E5) and runs the HSMS channels (SEMI E37) that comm.def defines over TCP. It
   holds no licence: Start reads the channels and then always answers that licensing failed. */
#include <errno.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <arpa/inet.h>
#include <netinet/in.h>
#include <sys/socket.h>

/* The result codes of Shdvr.cs */
enum {
    EI_COMM_OPEN_ERROR = 1, EI_COMM_CH_ERROR = 2, EI_COMM_SEND_ERROR = 3, EI_COMM_RECV_ERROR = 4,
    EI_COMM_OPENED_ALREADY = 6, EI_COMM_WRITE_LENGTH_ERR = 7, EI_COMM_T3_TIMEOUT = 13,
    EI_COMM_OTHER_ERROR = 20, EI_COMM_RCV_BUFF_OVERFLOW = 21, EI_COMM_DISCONNECTED = 22,
    EI_NO_MORE_ITEM = -1, EI_DEF_MSG_LEN_ERR = -31, EI_ITEM_CODE_ERR = -32, EI_ITEM_SIZE_ERR = -33,
    CHST_NOT_OPEN = 0, CHST_CONNECT_WAIT = 1, CHST_SELECT_WAIT = 2, CHST_SELECTED = 3
};
#define LICENSING_FAILED (-2)
#define HEAD 10        /* the HSMS message header */
#define MAX_CH 8

/* HSMS session types */
enum { SELECT_REQ = 1, SELECT_RSP = 2, LINKTEST_REQ = 5, LINKTEST_RSP = 6, SEPARATE_REQ = 9 };

typedef struct {
    unsigned char s, f, w;
    int sybt;
    unsigned char *text;
    int max_len, len, next, item_qty, work1, work2;
} TMSG_DEF;

/* ---------------- SECS-II messages ---------------- */

/* The size of one element of an item code; 0 for a code not in the table. */
static int unit_size(int code)
{
    switch (code) {
    case 0x00: case 0x20: case 0x24: case 0x40: case 0x44: case 0x64: case 0xA4: return 1;
    case 0x68: case 0xA8: return 2;
    case 0x70: case 0xB0: case 0x90: return 4;
    case 0x60: case 0xA0: case 0x80: return 8;
    }
    return 0;
}

/* Copies one number between host order and the big-endian order of a message. */
static void swap_copy(unsigned char *dst, const unsigned char *src, int size)
{
    int i;
    for (i = 0; i < size; i++)
#if __BYTE_ORDER__ == __ORDER_LITTLE_ENDIAN__
        dst[i] = src[size - 1 - i];
#else
        dst[i] = src[i];
#endif
}

int SECS_set_msg_head(TMSG_DEF *m, unsigned char *buf, int max_len, int s, int f, int w,
                      const unsigned char *sybt)
{
    if (max_len < HEAD) return EI_DEF_MSG_LEN_ERR;
    memset(buf, 0, HEAD);
    buf[2] = (w ? 0x80 : 0) | (s & 0x7F);
    buf[3] = f;
    if (sybt) memcpy(buf + 6, sybt, 4);
    memset(m, 0, sizeof *m);
    m->s = s; m->f = f; m->w = w ? 1 : 0;
    memcpy(&m->sybt, buf + 6, 4);
    m->text = buf; m->max_len = max_len; m->len = m->next = HEAD;
    return HEAD;
}

int SECS_add_msg_item(TMSG_DEF *m, int code, int dlen, const void *val)
{
    int unit = unit_size(code), bytes = code == 0 ? 0 : dlen * unit;
    int length = code == 0 ? dlen : bytes, nlen = length < 0x100 ? 1 : length < 0x10000 ? 2 : 3, i;
    unsigned char *p = m->text + m->len;

    if (unit == 0) return EI_ITEM_CODE_ERR;
    if (m->len + 1 + nlen + bytes > m->max_len) return EI_DEF_MSG_LEN_ERR;
    *p++ = code | nlen;
    for (i = nlen - 1; i >= 0; i--) *p++ = length >> (8 * i);
    if (code == 0x40 || code == 0x44) {
        /* Text up to its NUL, padded with spaces. Mono hands text on in UTF-8, which it also
           expects back: a character that the length would cut in two is left out. */
        int n = val ? (int)strnlen(val, bytes) : 0;
        if (n == bytes) while (n > 0 && (((const unsigned char *)val)[n] & 0xC0) == 0x80) n--;
        memcpy(p, val, n);
        memset(p + n, ' ', bytes - n);
    } else if (val) {
        for (i = 0; i < dlen && code != 0; i++) swap_copy(p + i * unit, (const unsigned char *)val + i * unit, unit);
    } else memset(p, 0, bytes);
    m->len += 1 + nlen + bytes;
    m->item_qty++;
    return m->len;
}

int SECS_get_msg_init(TMSG_DEF *m, unsigned char *buf, int len)
{
    memset(m, 0, sizeof *m);
    m->text = buf; m->max_len = m->len = len; m->next = HEAD;
    return len < HEAD ? EI_DEF_MSG_LEN_ERR : 0;
}

int SECS_get_msg_head(TMSG_DEF *m, int *s, int *f, int *w, unsigned char *sybt)
{
    if (m->len < HEAD) return EI_DEF_MSG_LEN_ERR;
    m->s = m->text[2] & 0x7F; m->f = m->text[3]; m->w = m->text[2] >> 7;
    memcpy(&m->sybt, m->text + 6, 4);
    *s = m->s; *f = m->f; *w = m->w;
    if (sybt) memcpy(sybt, m->text + 6, 4);
    return m->s;
}

/* Looks at the next item: returns its code and sets the count of its length bytes and its length
   (a list's item count, else its bytes). */
static int peek_item(const TMSG_DEF *m, int *nlen, int *length)
{
    const unsigned char *p = m->text + m->next;
    int i;

    if (m->next >= m->len) return EI_NO_MORE_ITEM;
    *nlen = p[0] & 3;
    if (*nlen == 0 || m->next + 1 + *nlen > m->len) return EI_ITEM_SIZE_ERR;
    for (*length = 0, i = 1; i <= *nlen; i++) *length = (*length << 8) | p[i];
    if ((p[0] & 0xFC) != 0 && m->next + 1 + *nlen + *length > m->len) return EI_ITEM_SIZE_ERR;
    return p[0] & 0xFC;
}

int SECS_get_item_code_size(TMSG_DEF *m, int *code, int *size, void *val)
{
    int nlen, length, c = peek_item(m, &nlen, &length);

    (void)val;
    if (c < 0) return c;
    *code = c;
    *size = unit_size(c) ? length / unit_size(c) : length;
    return c;
}

int SECS_get_data_item(TMSG_DEF *m, int code, int max, void *dest)
{
    int nlen, length, c = peek_item(m, &nlen, &length), unit, n, i;
    const unsigned char *p = m->text + m->next + 1;

    if (c < 0) return c;
    if (c != code) return EI_ITEM_CODE_ERR;
    m->next += 1 + nlen;
    if (c == 0) return length;
    p += nlen;
    unit = unit_size(c) ? unit_size(c) : 1;
    n = length / unit < max ? length / unit : max;
    for (i = 0; i < n && dest; i++) swap_copy((unsigned char *)dest + i * unit, p + i * unit, unit);
    m->next += length;
    return n;
}

/* ---------------- HSMS channels ---------------- */

/* A received message waiting for Recv, or a SendRecv waiting for its reply. */
typedef struct node {
    struct node *next;
    unsigned char sybt[4];
    unsigned char *msg;
    int len, conn;
} node;

typedef struct {
    int defined, active, port, t3;
    char addr[64];
    int open, stop, status, sock;
    int conn;                   /* counts the connections that ended */
    unsigned int sysb;
    pthread_t thread;
    node *queue, *waiters;
} channel;

static channel chans[MAX_CH + 1];
static char conf_name[100];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;        /* guards all of the above */
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;
static pthread_mutex_t wlock[MAX_CH + 1] = { [0 ... MAX_CH] = PTHREAD_MUTEX_INITIALIZER };  /* one writer a socket */

static int is_open(int ch) { return ch >= 1 && ch <= MAX_CH && chans[ch].open; }

static int stopping(channel *c)
{
    int r;
    pthread_mutex_lock(&lock);
    r = c->stop;
    pthread_mutex_unlock(&lock);
    return r;
}

/* Waits a second, or less when the channel is closed meanwhile. */
static void pause_1s(channel *c)
{
    int i;
    for (i = 0; i < 5 && !stopping(c); i++) usleep(200000);
}

/* The channel's next system bytes (called under lock). */
static void next_sybt(channel *c, unsigned char *sybt)
{
    if (++c->sysb == 0) c->sysb = 1;
    sybt[0] = c->sysb >> 24; sybt[1] = c->sysb >> 16; sybt[2] = c->sysb >> 8; sybt[3] = c->sysb;
}

static void unlink_node(node **list, node *n)
{
    for (; *list; list = &(*list)->next)
        if (*list == n) { *list = n->next; return; }
}

/* Writes the 4-byte length and the message on the channel's connection. */
static int send_frame(int ch, const unsigned char *msg, int len)
{
    unsigned char *frame = malloc(len + 4), *p = frame;
    int fd, n = len + 4;
    ssize_t k = 0;

    if (frame == NULL) return -1;
    frame[0] = len >> 24; frame[1] = len >> 16; frame[2] = len >> 8; frame[3] = len;
    memcpy(frame + 4, msg, len);
    pthread_mutex_lock(&wlock[ch]);
    pthread_mutex_lock(&lock);
    fd = chans[ch].sock;
    pthread_mutex_unlock(&lock);
    while (fd >= 0 && n > 0 && ((k = send(fd, p, n, MSG_NOSIGNAL)) > 0 || errno == EINTR))
        if (k > 0) { p += k; n -= k; }
    pthread_mutex_unlock(&wlock[ch]);
    free(frame);
    return n == 0 ? 0 : -1;
}

static int send_control(int ch, int stype, const unsigned char *sybt)
{
    unsigned char h[HEAD] = { 0xFF, 0xFF, 0, 0, 0, stype };
    memcpy(h + 6, sybt, 4);
    return send_frame(ch, h, HEAD);
}

static int read_all(int fd, unsigned char *p, int n)
{
    ssize_t k;
    while (n > 0) {
        k = recv(fd, p, n, 0);
        if (k < 0 && errno == EINTR) continue;
        if (k <= 0) return -1;
        p += k; n -= k;
    }
    return 0;
}

/* A primary goes to the queue that Recv reads; a reply to the SendRecv that waits for it. */
static void deliver(channel *c, unsigned char *msg, int len)
{
    node *n;

    pthread_mutex_lock(&lock);
    if (c->status == CHST_SELECTED && (msg[3] & 1)) {
        node **tail = &c->queue;
        if ((n = calloc(1, sizeof *n)) != NULL) {
            n->msg = msg; n->len = len; msg = NULL;
            while (*tail) tail = &(*tail)->next;
            *tail = n;
        }
    } else if (c->status == CHST_SELECTED) {
        for (n = c->waiters; n; n = n->next)
            if (n->msg == NULL && memcmp(n->sybt, msg + 6, 4) == 0) {
                n->msg = msg; n->len = len; msg = NULL;
                pthread_cond_broadcast(&changed);
                break;
            }
    }
    pthread_mutex_unlock(&lock);
    free(msg);
}

/* Reads the messages of one connection until it ends, the other end separates or Close. */
static void serve(int ch, channel *c, int fd)
{
    struct pollfd p = { fd, POLLIN, 0 };
    unsigned char lenb[4], *msg;
    int len, r;

    for (;;) {
        r = poll(&p, 1, 200);
        if (stopping(c) || (r < 0 && errno != EINTR)) return;
        if (r <= 0) continue;
        if (read_all(fd, lenb, 4) < 0) return;
        len = lenb[0] << 24 | lenb[1] << 16 | lenb[2] << 8 | lenb[3];
        if (len < HEAD || len > (1 << 24) || (msg = malloc(len)) == NULL) return;
        if (read_all(fd, msg, len) < 0 || msg[5] == SEPARATE_REQ) { free(msg); return; }
        if (msg[5] == 0) { deliver(c, msg, len); continue; }
        if (msg[5] == SELECT_REQ) send_control(ch, SELECT_RSP, msg + 6);
        if (msg[5] == LINKTEST_REQ) send_control(ch, LINKTEST_RSP, msg + 6);
        if (msg[5] == SELECT_REQ || (msg[5] == SELECT_RSP && msg[3] == 0)) {
            pthread_mutex_lock(&lock);
            c->status = CHST_SELECTED;
            pthread_mutex_unlock(&lock);
        }
        free(msg);
    }
}

static int connect_to(channel *c)
{
    struct sockaddr_in a = { .sin_family = AF_INET, .sin_port = htons(c->port) };
    int fd = socket(AF_INET, SOCK_STREAM, 0);

    inet_pton(AF_INET, c->addr, &a.sin_addr);
    if (fd >= 0 && connect(fd, (struct sockaddr *)&a, sizeof a) == 0) return fd;
    if (fd >= 0) close(fd);
    pause_1s(c);
    return -1;
}

static int accept_from(channel *c, int *lsock)
{
    struct sockaddr_in a = { .sin_family = AF_INET, .sin_port = htons(c->port) };
    struct pollfd p = { *lsock, POLLIN, 0 };
    int one = 1;

    if (*lsock < 0) {
        p.fd = *lsock = socket(AF_INET, SOCK_STREAM, 0);
        inet_pton(AF_INET, c->addr, &a.sin_addr);
        setsockopt(*lsock, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
        if (*lsock < 0 || bind(*lsock, (struct sockaddr *)&a, sizeof a) < 0 || listen(*lsock, 1) < 0) {
            if (*lsock >= 0) close(*lsock);
            *lsock = -1;
            pause_1s(c);
            return -1;
        }
    }
    return poll(&p, 1, 200) > 0 ? accept(*lsock, NULL, NULL) : -1;
}

static void *channel_thread(void *arg)
{
    int ch = (int)(intptr_t)arg, lsock = -1, fd;
    channel *c = &chans[ch];
    unsigned char sybt[4];

    while (!stopping(c)) {
        fd = c->active ? connect_to(c) : accept_from(c, &lsock);
        if (fd < 0) continue;
        pthread_mutex_lock(&lock);
        c->sock = fd;
        c->status = CHST_SELECT_WAIT;
        next_sybt(c, sybt);
        pthread_mutex_unlock(&lock);
        if (!c->active || send_control(ch, SELECT_REQ, sybt) == 0) serve(ch, c, fd);

        pthread_mutex_lock(&wlock[ch]);
        pthread_mutex_lock(&lock);
        c->sock = -1;
        c->conn++;
        c->status = CHST_CONNECT_WAIT;
        pthread_cond_broadcast(&changed);
        pthread_mutex_unlock(&lock);
        close(fd);
        pthread_mutex_unlock(&wlock[ch]);
    }
    if (lsock >= 0) close(lsock);
    return NULL;
}

/* Checks the channel, gives a primary with system bytes 0 the channel's next ones, registers the
   waiter of a SendRecv, and sends. */
static int send_msg(int ch, unsigned char *msg, int len, node *waiter)
{
    channel *c = &chans[ch];
    int r = 0;

    pthread_mutex_lock(&lock);
    if (!is_open(ch)) r = EI_COMM_CH_ERROR;
    else if (len < HEAD) r = EI_COMM_WRITE_LENGTH_ERR;
    else if (c->status != CHST_SELECTED) r = EI_COMM_SEND_ERROR;
    else {
        if ((msg[3] & 1) && memcmp(msg + 6, "\0\0\0\0", 4) == 0) next_sybt(c, msg + 6);
        if (waiter) {
            memcpy(waiter->sybt, msg + 6, 4);
            waiter->conn = c->conn;
            waiter->next = c->waiters;
            c->waiters = waiter;
        }
    }
    pthread_mutex_unlock(&lock);
    if (r == 0 && send_frame(ch, msg, len) < 0) {
        r = EI_COMM_SEND_ERROR;
        pthread_mutex_lock(&lock);
        if (waiter) unlink_node(&c->waiters, waiter);
        pthread_mutex_unlock(&lock);
    }
    return r;
}

int SECS_Send(int ch, unsigned char *msg, int len, int *ei)
{
    int r = send_msg(ch, msg, len, NULL);
    if (ei) *ei = r;
    return r;
}

int SECS_SendRecv(int ch, unsigned char *smsg, int slen, unsigned char *rmsg, int rsize, int *rlen, int *ei)
{
    node w = { 0 };
    int wait = slen >= HEAD && (smsg[2] & 0x80), r = send_msg(ch, smsg, slen, wait ? &w : NULL);
    channel *c = &chans[ch];
    struct timespec until;

    if (r == 0 && wait) {
        clock_gettime(CLOCK_REALTIME, &until);
        until.tv_sec += c->t3;
        pthread_mutex_lock(&lock);
        while (w.msg == NULL && c->open && c->conn == w.conn && r == 0)
            if (pthread_cond_timedwait(&changed, &lock, &until) == ETIMEDOUT) r = EI_COMM_T3_TIMEOUT;
        unlink_node(&c->waiters, &w);
        pthread_mutex_unlock(&lock);
        if (w.msg == NULL && r == 0) r = EI_COMM_DISCONNECTED;
        else if (w.msg && w.len > rsize) r = EI_COMM_RCV_BUFF_OVERFLOW;
        else if (w.msg) { r = 0; memcpy(rmsg, w.msg, w.len); *rlen = w.len; }
        free(w.msg);
    }
    if (ei) *ei = r;
    return r;
}

int SECS_RecvCk(int ch, int *size)
{
    int r;
    pthread_mutex_lock(&lock);
    if (!is_open(ch)) r = EI_COMM_CH_ERROR;
    else if ((r = chans[ch].queue != NULL)) *size = chans[ch].queue->len;
    pthread_mutex_unlock(&lock);
    return r;
}

int SECS_Recv(int ch, unsigned char *buf, int bsize, int *len, int *ei)
{
    node *q = NULL;
    int r = 0;

    pthread_mutex_lock(&lock);
    if (!is_open(ch)) r = EI_COMM_CH_ERROR;
    else if ((q = chans[ch].queue) == NULL) r = EI_COMM_RECV_ERROR;
    else chans[ch].queue = q->next;
    pthread_mutex_unlock(&lock);
    if (q) {
        *len = q->len;
        if (q->len > bsize) r = EI_COMM_RCV_BUFF_OVERFLOW;
        else memcpy(buf, q->msg, q->len);
        free(q->msg);
        free(q);
    }
    if (ei) *ei = r;
    return r;
}

int SECS_GetStatus(int ch)
{
    int r;
    pthread_mutex_lock(&lock);
    r = is_open(ch) ? chans[ch].status : CHST_NOT_OPEN;
    pthread_mutex_unlock(&lock);
    return r;
}

int SECS_Open(int ch)
{
    channel *c = &chans[ch];
    int r = 0;

    pthread_mutex_lock(&lock);
    if (ch < 1 || ch > MAX_CH || !c->defined) r = EI_COMM_CH_ERROR;
    else if (c->open) r = EI_COMM_OPENED_ALREADY;
    else {
        c->open = 1; c->stop = 0; c->sock = -1; c->status = CHST_CONNECT_WAIT;
        if (pthread_create(&c->thread, NULL, channel_thread, (void *)(intptr_t)ch) != 0) {
            c->open = 0; c->status = CHST_NOT_OPEN;
            r = EI_COMM_OTHER_ERROR;
        }
    }
    pthread_mutex_unlock(&lock);
    return r;
}

int SECS_Close(int ch)
{
    channel *c = &chans[ch];
    unsigned char sybt[4];
    int selected;
    node *q;

    pthread_mutex_lock(&lock);
    if (!is_open(ch)) { pthread_mutex_unlock(&lock); return EI_COMM_CH_ERROR; }
    selected = c->status == CHST_SELECTED;
    next_sybt(c, sybt);
    pthread_mutex_unlock(&lock);
    if (selected) send_control(ch, SEPARATE_REQ, sybt);

    pthread_mutex_lock(&lock);
    c->stop = 1;
    if (c->sock >= 0) shutdown(c->sock, SHUT_RDWR);
    pthread_mutex_unlock(&lock);
    pthread_join(c->thread, NULL);

    pthread_mutex_lock(&lock);
    while ((q = c->queue) != NULL) { c->queue = q->next; free(q->msg); free(q); }
    c->open = 0;
    c->status = CHST_NOT_OPEN;
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    return 0;
}

/* Reads the channels of the settings file. The real driver is licensed and this stand-in holds
   no licence, so Start always answers that licensing failed; the channels it read stay ready. */
int SECS_Start(const char *conf)
{
    FILE *fp = conf ? fopen(conf, "r") : NULL;
    char line[256], mode[16], addr[64];
    int ch, port, t3;

    if (fp == NULL) return EI_COMM_OPEN_ERROR;
    pthread_mutex_lock(&lock);
    for (ch = 1; ch <= MAX_CH; ch++) chans[ch].defined = chans[ch].open;
    while (fgets(line, sizeof line, fp)) {
        if (sscanf(line, "%d %15s %63s %d %d", &ch, mode, addr, &port, &t3) != 5 || ch < 1 || ch > MAX_CH
            || chans[ch].open || (strcmp(mode, "active") != 0 && strcmp(mode, "passive") != 0)) continue;
        chans[ch].defined = 1;
        chans[ch].active = strcmp(mode, "active") == 0;
        strcpy(chans[ch].addr, addr);
        chans[ch].port = port;
        chans[ch].t3 = t3;
    }
    snprintf(conf_name, sizeof conf_name, "%s", conf);
    pthread_mutex_unlock(&lock);
    fclose(fp);
    return LICENSING_FAILED;
}

void SECS_Terminate(void)
{
    int ch;

    for (ch = 1; ch <= MAX_CH; ch++) SECS_Close(ch);
    pthread_mutex_lock(&lock);
    for (ch = 1; ch <= MAX_CH; ch++) chans[ch].defined = 0;
    conf_name[0] = 0;
    pthread_mutex_unlock(&lock);
}

void SECS_GetSerialNo(char *buf)
{
    int ch, n;

    pthread_mutex_lock(&lock);
    if (conf_name[0] == 0) strcpy(buf, "HSMS driver stand-in (stubs/shdvr3.c): no settings read");
    else {
        n = sprintf(buf, "HSMS driver stand-in (stubs/shdvr3.c): %s, channels", conf_name);
        for (ch = 1; ch <= MAX_CH; ch++)
            if (chans[ch].defined) n += sprintf(buf + n, " %d", ch);
    }
    pthread_mutex_unlock(&lock);
}
