/*
 * Stand-in for vmax2fpi.dll, the Windows driver DLL that talks to the fiscal printer on a serial
 * port. Neither the DLL, the port, the printer nor the Windows registry can be had here, so this
 * library holds only the functions VmaxDllComCWClass calls, over plain text files:
 *   VMAX2FPI_PRINTER  the printer: one answer a line, taken in order, one for each
 *                     SendSerialMessage; "code|field1|field2|..." where code is the exchange's
 *                     result (0 SUCCESS, 4 COMMAND_ANSWER for a refused command).
 *   VMAX2FPI_LOG      the wire: "OPEN <port> <baud>" and each frame sent, its fields joined by '|'.
 *   VMAX2FPI_REGISTRY the registry: one key a line.
 * Text arrives as UTF-8 and lengths count characters, as the callers' Len does.
 * Mono copies a string argument back after the call, reading one byte for each character it had,
 * so AddMessageField and CharSubstitution write their text back one byte a character, in its
 * plain form, where Windows would send it in the ANSI code page untouched.
 */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SUCCESS 0
#define IDLE 1
#define PRO_RESP_COMM 3

static FILE *printer;
static char *frame;
static size_t frame_len, frame_cap;
static uint32_t frame_fields;
static char *reply;
static uint32_t last_error = SUCCESS;

/* Bytes taken by the first chars UTF-8 characters of s, stopping at its end. */
static size_t utf8_bytes(const char *s, uint32_t chars)
{
    size_t n = 0;
    while (s[n] && chars--)
        for (n++; (s[n] & 0xC0) == 0x80; n++)
            ;
    return n;
}

/* Unicode code point of the UTF-8 character at s. */
static uint32_t code_point(const char *s, size_t bytes)
{
    uint32_t c = (unsigned char)s[0];
    if (bytes > 1)
        c &= 0x3F >> (bytes - 1);
    for (size_t i = 1; i < bytes; i++)
        c = (c << 6) | (s[i] & 0x3F);
    return c;
}

/* The plain letter of a Latin-1 character, '?' for any other. */
static char plain_letter(uint32_t c)
{
    static const char plain[] = "AAAAAA?CEEEEIIII?NOOOOO?OUUUUY??aaaaaa?ceeeeiiii?nooooo?ouuuuy?y";
    return c >= 0xC0 && c <= 0xFF ? plain[c - 0xC0] : '?';
}

/* Writes the first chars characters of s back one byte a character, ASCII as it is, and moves
 * the rest of s up behind them. */
static void write_back(char *s, uint32_t chars)
{
    size_t i = 0, o = 0, bytes;
    for (; s[i] && chars--; i += bytes) {
        uint32_t c = code_point(s + i, bytes = utf8_bytes(s + i, 1));
        s[o++] = c < 0x80 ? (char)c : plain_letter(c);
    }
    memmove(s + o, s + i, strlen(s + i) + 1);
}

static void log_line(const char *text)
{
    const char *name = getenv("VMAX2FPI_LOG");
    FILE *log = name ? fopen(name, "a") : NULL;
    if (log) {
        fprintf(log, "%s\n", text);
        fclose(log);
    }
}

uint32_t OpenSerialPort(uint16_t port, uint32_t baud)
{
    char line[64];
    const char *name = getenv("VMAX2FPI_PRINTER");
    snprintf(line, sizeof line, "OPEN %u %u", port, baud);
    log_line(line);
    if (printer)
        fclose(printer);
    printer = name ? fopen(name, "r") : NULL;
    return printer ? SUCCESS : PRO_RESP_COMM;
}

uint32_t CloseSerialPort(void)
{
    if (printer)
        fclose(printer);
    printer = NULL;
    return SUCCESS;
}

void PurgeMessage(void)
{
    frame_len = 0;
    frame_fields = 0;
}

uint32_t AddMessageField(char *field, uint32_t len)
{
    size_t n = utf8_bytes(field, len);
    if (frame_len + n + 2 > frame_cap) {
        frame_cap = (frame_len + n + 2) * 2;
        frame = realloc(frame, frame_cap);
    }
    if (frame_fields++)
        frame[frame_len++] = '|';
    memcpy(frame + frame_len, field, n);
    frame_len += n;
    frame[frame_len] = 0;
    write_back(field, len);
    return frame_fields;
}

/* Sends the frame and takes the printer's next answer at once. */
uint32_t SendSerialMessage(void)
{
    size_t cap = 0;
    free(reply);
    reply = NULL;
    last_error = PRO_RESP_COMM;
    if (!printer)
        return last_error;
    log_line(frame_fields ? frame : "");
    if (getline(&reply, &cap, printer) < 0) {
        free(reply);
        reply = NULL;
        return last_error;
    }
    reply[strcspn(reply, "\r\n")] = 0;
    last_error = (uint32_t)strtoul(reply, NULL, 10);
    return last_error;
}

/* The state the exchange settled on: IDLE after a success, else its error code. */
uint32_t GetCommunicationState(void)
{
    return last_error == SUCCESS ? IDLE : last_error;
}

uint32_t GetLastCommError(void)
{
    return last_error;
}

/* Copies reply field n (from 1) into buf, without a NUL and never past it; len counts characters. */
uint32_t GetMessageField(char *buf, uint32_t *len, uint32_t n)
{
    const char *field = reply ? strchr(reply, '|') : NULL;
    size_t size = strlen(buf), bytes = 0, next;
    *len = 0;
    while (field && --n)
        field = strchr(field + 1, '|');
    if (!field)
        return *len;
    field++;
    while (field[bytes] && field[bytes] != '|' && (next = utf8_bytes(field + bytes, 1) + bytes) <= size) {
        bytes = next;
        (*len)++;
    }
    memcpy(buf, field, bytes);
    return *len;
}

void GetApiVersion(char *buf)
{
    static const char version[] = "vmax2fpi stand-in 1.0";
    size_t n = strlen(buf);
    memcpy(buf, version, n < sizeof version - 1 ? n : sizeof version - 1);
}

int32_t CheckRegistryKeyExistance(const char *key)
{
    const char *name = getenv("VMAX2FPI_REGISTRY");
    FILE *registry = name ? fopen(name, "r") : NULL;
    char *line = NULL;
    size_t cap = 0;
    int32_t found = 0;
    if (!registry)
        return 0;
    while (!found && getline(&line, &cap, registry) >= 0) {
        line[strcspn(line, "\r\n")] = 0;
        found = strcmp(line, key) == 0;
    }
    free(line);
    fclose(registry);
    return found;
}

/* Writes one character into out for each character of in, never past out, then writes in back. */
void CharSubstitution(char *in, char *out)
{
    size_t size = strlen(out), o = 0, i = 0, bytes;
    for (; in[i] && o < size; i += bytes) {
        uint32_t c = code_point(in + i, bytes = utf8_bytes(in + i, 1));
        out[o++] = c >= 0x20 && c < 0x7F ? (char)c : plain_letter(c);
    }
    write_back(in, UINT32_MAX);
}

/* Fletcher-16 over the first len characters of field, then the characters of parm. */
uint16_t Fletcher16(const char *field, uint32_t len, const char *parm)
{
    uint32_t sum1 = 0, sum2 = 0;
    const char *parts[2] = { field, parm };
    size_t ends[2] = { utf8_bytes(field, len), strlen(parm) };
    for (int p = 0; p < 2; p++)
        for (size_t i = 0, bytes; i < ends[p]; i += bytes) {
            sum1 = (sum1 + code_point(parts[p] + i, bytes = utf8_bytes(parts[p] + i, 1))) % 255;
            sum2 = (sum2 + sum1) % 255;
        }
    return (uint16_t)(sum2 << 8 | sum1);
}
