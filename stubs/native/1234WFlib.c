/* 1234WFlib: stands in for 1234WFlib.dll, the unit's WiFi module library (card, scan, connect), with
 * the members AC788app calls (modIo.vb "WF LIBRARY API"). A plain WiFi module: the card and the
 * networks in range are read from the unit's file \Windows\wifi.ini ($CE_ROOT/Windows/wifi.ini),
 * where the module also keeps its state (the network connected to, the preferred ones):
 *   [Card]             Name, Description, Mac (no Name: no card), Connected (the SSID, or empty)
 *   [Network <SSID>]   Signal (dBm), Authentication and Privacy (NDIS 802.11 values 0..7), Key,
 *                      Hidden (1: not broadcast, reached by name only), InRange (0: out of range),
 *                      Preferred (1: remembered; set on a connect), and the card's address there:
 *                      Ip, Subnet, Gateway, Dhcp (1: got by DHCP)
 * Scans and TCP/IP information are reported through the callback the app registers
 * (WF_SetCallBack), synchronously, with the WF_MSGCODE codes of modIo.vb. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

enum { WF_ERROR, DISC_START, DISC_AVAILABLE, DISC_PREFERRED, DISC_AUTH, DISC_PRIVACY, DISC_END, TCP_START,
       TCP_ITEM, TCP_DESCRIPTION, TCP_TYPE, TCP_IP, TCP_SUBNET, TCP_GATEWAY, TCP_DHCP, TCP_MAC, TCP_END };

typedef void (*wf_callback)(int32_t code, int32_t param, const char *str);
static wf_callback cb;

#define NNET 32
struct net { char ssid[64], key[64], ip[32], subnet[32], gateway[32]; int signal, auth, privacy, hidden, inrange, preferred, dhcp; };
static struct { char name[64], description[128], mac[32], connected[64]; int n; struct net net[NNET]; } W;

static const char *path(void)
{
    static char p[1024];
    const char *r = getenv("CE_ROOT");
    snprintf(p, sizeof p, "%s/Windows/wifi.ini", r && *r ? r : ".");
    return p;
}

static char *trim(char *s)
{
    char *e;
    while (*s == ' ' || *s == '\t') s++;
    for (e = s + strlen(s); e > s && strchr(" \t\r\n", e[-1]); e--) ;
    *e = 0;
    return s;
}

static void load(void)
{
    char line[512], *k, *v, *eq;
    struct net *n = NULL;
    int card = 0;
    FILE *f = fopen(path(), "r");
    memset(&W, 0, sizeof W);
    if (!f) return;
    while (fgets(line, sizeof line, f)) {
        k = trim(line);
        if (*k == '[') {
            card = !strncasecmp(k, "[Card]", 6), n = NULL;
            if (!strncasecmp(k, "[Network ", 9) && W.n < NNET) {
                n = &W.net[W.n++];
                memset(n, 0, sizeof *n), n->inrange = 1, n->signal = -100;
                snprintf(n->ssid, sizeof n->ssid, "%.*s", (int)strcspn(k + 9, "]"), k + 9);
            }
            continue;
        }
        if (*k == ';' || !(eq = strchr(k, '='))) continue;
        *eq = 0, k = trim(k), v = trim(eq + 1);
#define S(field, name) if (!strcasecmp(k, name)) snprintf(field, sizeof field, "%s", v)
#define I(field, name) if (!strcasecmp(k, name)) field = atoi(v)
        if (card) { S(W.name, "Name"); S(W.description, "Description"); S(W.mac, "Mac"); S(W.connected, "Connected"); }
        else if (n) {
            S(n->key, "Key"); S(n->ip, "Ip"); S(n->subnet, "Subnet"); S(n->gateway, "Gateway");
            I(n->signal, "Signal"); I(n->auth, "Authentication"); I(n->privacy, "Privacy"); I(n->hidden, "Hidden");
            I(n->inrange, "InRange"); I(n->preferred, "Preferred"); I(n->dhcp, "Dhcp");
        }
    }
    fclose(f);
}

/* Writes "key = value" in [section] of the file (replacing the key, else adding it after the header). */
static void set(const char *section, const char *key, const char *value)
{
    char *out = NULL, line[512], t[512], *k, *eq;
    size_t len = 0;
    int in = 0, done = 0;
    FILE *f = fopen(path(), "r"), *m = open_memstream(&out, &len);
    while (f && fgets(line, sizeof line, f)) {
        snprintf(t, sizeof t, "%s", line), k = trim(t);
        if (*k == '[') {
            if (in && !done) fprintf(m, "%s = %s\n", key, value), done = 1;
            in = !strncasecmp(k + 1, section, strlen(section)) && k[1 + strlen(section)] == ']';
        } else if (in && !done && (eq = strchr(k, '=')) && (*eq = 0, !strcasecmp(trim(k), key))) {
            fprintf(m, "%s = %s\n", key, value), done = 1;
            continue;
        }
        fputs(line, m);
        if (!strchr(line, '\n')) fputc('\n', m);
    }
    if (!done && !in) fprintf(m, "[%s]\n", section);
    if (!done) fprintf(m, "%s = %s\n", key, value);
    fclose(m);
    if (f) fclose(f);
    if ((f = fopen(path(), "w"))) fwrite(out, 1, len, f), fclose(f);
    free(out);
}

static struct net *find(const char *ssid)
{
    for (int i = 0; ssid && i < W.n; i++) if (!strcmp(W.net[i].ssid, ssid)) return &W.net[i];
    return NULL;
}

static void report(int code, int param, const char *s) { if (cb) cb(code, param, s ? s : ""); }

/* A string the caller passes as a buffer (UTF-16, 256 characters) and reads back up to its first NUL. */
static void out_w(uint16_t *w, const char *s)
{
    int i;
    if (!w) return;
    for (i = 0; s[i] && i < 255; i++) w[i] = (unsigned char)s[i];
    w[i] = 0;
}

int32_t WF_SetCallBack(wf_callback f)
{
    cb = f;
    return 0;
}

/* The card's name and the SSID it is connected to: -1 no card, 0 not connected, 1 connected. */
int32_t WF_GetCardConnectedSSID(uint16_t *card, uint16_t *ssid)
{
    load();
    if (!*W.name) return -1;
    out_w(card, W.name);
    if (!*W.connected || !find(W.connected)) return 0;
    out_w(ssid, W.connected);
    return 1;
}

/* Wireless zero config refresh: -2 when there is no card or no network in range. */
int32_t WF_RefreshWzc(void)
{
    load();
    for (int i = 0; *W.name && i < W.n; i++) if (W.net[i].inrange) return 0;
    return -2;
}

/* The networks in range (signal, authentication, privacy), then the preferred ones, then the end. */
int32_t WF_ScanSSID(void)
{
    load();
    report(DISC_START, 0, "");
    if (!*W.name) {
        report(WF_ERROR, 0, "no WiFi card");
        return -1;
    }
    for (int i = 0; i < W.n; i++) {
        struct net *n = &W.net[i];
        if (!n->inrange || n->hidden) continue;
        report(DISC_AVAILABLE, n->signal, n->ssid);
        report(DISC_AUTH, n->auth, n->ssid);
        report(DISC_PRIVACY, n->privacy, n->ssid);
    }
    for (int i = 0; i < W.n; i++) if (W.net[i].preferred) report(DISC_PREFERRED, W.net[i].signal, W.net[i].ssid);
    report(DISC_END, 0, "");
    return 0;
}

/* Connects when the network is in range and, unless it is open (privacy 1, WEP disabled), the key is
 * its key: 0; else 1 and the card stays disconnected. */
int32_t WF_ConnectSSID(const char *ssid, const char *key, int32_t auth, int32_t privacy)
{
    struct net *n;
    load();
    n = find(ssid);
    if (!*W.name || !n || !n->inrange || (n->privacy != 1 && strcmp(key ? key : "", n->key))) return 1;
    char sec[80];
    set("Card", "Connected", n->ssid);
    snprintf(sec, sizeof sec, "Network %s", n->ssid);
    set(sec, "Preferred", "1");
    return 0;
}

void WF_Disconnect(void)
{
    load();
    if (*W.connected) set("Card", "Connected", "");
}

/* Signal, authentication and privacy of a network in range: 0, else -1. */
int32_t WF_GetSSIDInfo(const char *ssid, int32_t *rssi, int32_t *auth, int32_t *privacy)
{
    struct net *n;
    load();
    if (!(n = find(ssid)) || !n->inrange) return -1;
    if (rssi) *rssi = n->signal;
    if (auth) *auth = n->auth;
    if (privacy) *privacy = n->privacy;
    return 0;
}

/* The card's TCP/IP settings: those of the network it is connected to, none when disconnected. */
int32_t WF_GetInfoTcpIp(void)
{
    struct net *n;
    load();
    report(TCP_START, 0, "");
    if (*W.name) {
        n = *W.connected ? find(W.connected) : NULL;
        report(TCP_ITEM, 0, W.name);
        report(TCP_DESCRIPTION, 0, W.description);
        report(TCP_TYPE, 0, "Wireless");
        report(TCP_IP, 0, n ? n->ip : "0.0.0.0");
        report(TCP_SUBNET, 0, n ? n->subnet : "");
        report(TCP_GATEWAY, 0, n ? n->gateway : "");
        report(TCP_DHCP, n ? n->dhcp : 1, "");
        report(TCP_MAC, 0, W.mac);
    }
    report(TCP_END, 0, "");
    return 0;
}
