/* Stand-in for Windows' winscard.dll (PC/SC) with one card reader and the card on it; not the real service.
   Built with gcc -shared -fPIC into libwinscard.so, which Mono loads for a DllImport of "winscard.dll".
   The reader is plugged in while WINSCARD_CARD is set. It names a text file, the card on the reader (no file:
   the reader is empty): line 1 the ATR, line 2 the answer to GET DATA FF CA 00 00 (UID or IDm), line 3,
   optional, the answer to FF CA 01 00 (PMm), each in hex digits. Windows' sizes: LONG and DWORD 32-bit. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef int32_t LONG;
typedef uint32_t DWORD;
typedef unsigned char BYTE;
typedef intptr_t SCARDCONTEXT;
typedef intptr_t SCARDHANDLE;
typedef struct { char *szReader; void *pvUserData; DWORD dwCurrentState, dwEventState, cbAtr; BYTE rgbAtr[36]; } SCARD_READERSTATE_A;
typedef struct { DWORD dwProtocol, cbPciLength; } SCARD_IO_REQUEST;

#define SCARD_S_SUCCESS 0
#define SCARD_E_INSUFFICIENT_BUFFER ((LONG)0x80100008)
#define SCARD_E_TIMEOUT ((LONG)0x8010000A)
#define SCARD_E_NO_SMARTCARD ((LONG)0x8010000C)
#define SCARD_E_NO_READERS_AVAILABLE ((LONG)0x8010002E)
#define SCARD_STATE_CHANGED 0x2
#define SCARD_STATE_EMPTY 0x10
#define SCARD_STATE_PRESENT 0x20
#define SCARD_PROTOCOL_T1 2
#define POLL_MS 20

static const char READER[] = "winscard stand-in reader 0";

/* Line `line` (0 = the first) of the card file as bytes: their count, or -1 when no card lies on the reader
   or the file has no such line. */
static int card_line(int line, BYTE *out, int max)
{
    const char *path = getenv("WINSCARD_CARD");
    char text[1024];
    FILE *file = path ? fopen(path, "r") : NULL;
    int count = -1;
    if (!file)
        return -1;
    while (fgets(text, sizeof text, file))
        if (line-- == 0) {
            char *p = text;
            unsigned int byte;
            int used;
            for (count = 0; count < max && sscanf(p, " %2x%n", &byte, &used) == 1; p += used)
                out[count++] = (BYTE)byte;
            break;
        }
    fclose(file);
    return count;
}

LONG SCardEstablishContext(DWORD scope, const void *reserved1, const void *reserved2, SCARDCONTEXT *context)
{
    *context = 1;
    return SCARD_S_SUCCESS;
}

LONG SCardReleaseContext(SCARDCONTEXT context)
{
    return SCARD_S_SUCCESS;
}

/* The reader's name, then the empty name that closes the list. */
LONG SCardListReadersA(SCARDCONTEXT context, const char *groups, char *readers, DWORD *length)
{
    DWORD needed = sizeof READER + 1;
    if (!getenv("WINSCARD_CARD"))
        return SCARD_E_NO_READERS_AVAILABLE;
    if (readers) {
        if (*length < needed) {
            *length = needed;
            return SCARD_E_INSUFFICIENT_BUFFER;
        }
        memcpy(readers, READER, sizeof READER);
        readers[sizeof READER] = '\0';
    }
    *length = needed;
    return SCARD_S_SUCCESS;
}

LONG SCardGetStatusChangeA(SCARDCONTEXT context, DWORD timeout, SCARD_READERSTATE_A *states, DWORD count)
{
    struct timespec pause = { 0, POLL_MS * 1000000L };
    for (DWORD waited = 0;; waited += POLL_MS) {
        int changed = 0;
        for (DWORD i = 0; i < count; i++) {
            BYTE atr[36];
            int length = card_line(0, atr, sizeof atr);
            DWORD state = length < 0 ? SCARD_STATE_EMPTY : SCARD_STATE_PRESENT;
            if ((states[i].dwCurrentState & (SCARD_STATE_EMPTY | SCARD_STATE_PRESENT)) == state)
                continue;
            states[i].dwEventState = state | SCARD_STATE_CHANGED;
            states[i].cbAtr = length < 0 ? 0 : length;
            memcpy(states[i].rgbAtr, atr, states[i].cbAtr);
            changed = 1;
        }
        if (changed)
            return SCARD_S_SUCCESS;
        if (waited >= timeout)
            return SCARD_E_TIMEOUT;
        nanosleep(&pause, NULL);
    }
}

LONG SCardConnectA(SCARDCONTEXT context, const char *reader, DWORD share, DWORD protocols, SCARDHANDLE *card, DWORD *active)
{
    BYTE atr[36];
    if (card_line(0, atr, sizeof atr) < 0)
        return SCARD_E_NO_SMARTCARD;
    *card = 1;
    *active = SCARD_PROTOCOL_T1;
    return SCARD_S_SUCCESS;
}

/* GET DATA FF CA 00 00 and FF CA 01 00 answer lines 2 and 3 of the card file with 90 00; a missing line
   answers 6A 81, any other command 6D 00. */
LONG SCardTransmit(SCARDHANDLE card, const SCARD_IO_REQUEST *send_pci, const BYTE *send, DWORD send_length,
                   SCARD_IO_REQUEST *receive_pci, BYTE *receive, DWORD *receive_length)
{
    BYTE answer[258];
    int get_data = send_length >= 4 && send[0] == 0xFF && send[1] == 0xCA && send[2] <= 1 && send[3] == 0;
    int length = get_data ? card_line(1 + send[2], answer, 256) : -1;
    if (length >= 0) {
        answer[length++] = 0x90;
        answer[length++] = 0x00;
    } else {
        answer[0] = get_data ? 0x6A : 0x6D;
        answer[1] = get_data ? 0x81 : 0x00;
        length = 2;
    }
    if (*receive_length < (DWORD)length)
        return SCARD_E_INSUFFICIENT_BUFFER;
    memcpy(receive, answer, length);
    *receive_length = length;
    return SCARD_S_SUCCESS;
}

LONG SCardDisconnect(SCARDHANDLE card, DWORD disposition)
{
    return SCARD_S_SUCCESS;
}
