/*
 * Stand-in for cardprime.dll, the card reader's driver that SmartCardInterop calls.
 * It simulates one reader and one card: the card is in the reader while the file named by
 * the environment variable CARDPRIME_CARD_FILE exists, and that file's content is the card
 * string (fields separated by Chr(28)). With the variable unset there is no reader.
 * Built by gcc as libcardprime.dll.so beside SmartCardInterop.dll, where Mono finds it.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERR_OK              0x20000000
#define ERR_NOT_INITIALIZED 0x20000001
#define ERR_NO_CARD         0x20000002
#define ERR_NO_READER       0x20000003
#define ERR_WRITE_FAILED    0x20000004

/* SmartCard hands over StringBuilders of capacity 300 for card strings and 260 for the port. */
#define CARD_BUFFER 300
#define READER_PORT "COM1"

static int initialized = 0;
static int allowInsertCardDialog, allowRemoveCardDialog, allowReadCardProgressBar,
    allowWriteCardProgressBar, allowSystemKeyConfirmation, enableBalanceDisplay, enableReturnButton;

static const char *card_file(void) { return getenv("CARDPRIME_CARD_FILE"); }

int GetReaderPort(char *port) {
    if (card_file() == NULL) return ERR_NO_READER;
    strcpy(port, READER_PORT);
    return ERR_OK;
}

int Initialize(char *port) {
    if (card_file() == NULL || strcmp(port, READER_PORT) != 0) return ERR_NO_READER;
    initialized = 1;
    return ERR_OK;
}

int Finalize(void) {
    initialized = 0;
    return ERR_OK;
}

int CardPresent(void) {
    const char *name = card_file();
    FILE *f = name ? fopen(name, "rb") : NULL;
    if (f == NULL) return ERR_NO_CARD;
    fclose(f);
    return ERR_OK;
}

int ReadCardString(char *cardString) {
    if (!initialized) return ERR_NOT_INITIALIZED;
    const char *name = card_file();
    FILE *f = name ? fopen(name, "rb") : NULL;
    if (f == NULL) return ERR_NO_CARD;
    size_t n = fread(cardString, 1, CARD_BUFFER - 1, f);
    cardString[n] = '\0';
    fclose(f);
    return ERR_OK;
}

int WriteCardString(char *cardString) {
    if (!initialized) return ERR_NOT_INITIALIZED;
    if (CardPresent() != ERR_OK) return ERR_NO_CARD;
    FILE *f = fopen(card_file(), "wb");
    if (f == NULL) return ERR_WRITE_FAILED;
    size_t n = strlen(cardString);
    int ok = fwrite(cardString, 1, n, f) == n;
    return fclose(f) == 0 && ok ? ERR_OK : ERR_WRITE_FAILED;
}

int CreateInstallation(unsigned short installationID, char *installationName) {
    return initialized ? ERR_OK : ERR_NOT_INITIALIZED;
}

int SetAllowInsertCardDialog(int flag) { allowInsertCardDialog = flag; return ERR_OK; }
int SetAllowRemoveCardDialog(int flag) { allowRemoveCardDialog = flag; return ERR_OK; }
int SetAllowReadCardProgressBar(int flag) { allowReadCardProgressBar = flag; return ERR_OK; }
int SetAllowWriteCardProgressBar(int flag) { allowWriteCardProgressBar = flag; return ERR_OK; }
int SetAllowSystemKeyConfirmation(int flag) { allowSystemKeyConfirmation = flag; return ERR_OK; }
int SetEnableBalanceDisplay(int flag) { enableBalanceDisplay = flag; return ERR_OK; }
int SetEnableReturnButton(int flag) { enableReturnButton = flag; return ERR_OK; }

int GetError(int errorNumber, char *text, unsigned short maxLen) {
    const char *message;
    switch (errorNumber) {
    case ERR_OK: message = "OK"; break;
    case ERR_NOT_INITIALIZED: message = "DLL Not Initialized"; break;
    case ERR_NO_CARD: message = "No Card In Reader"; break;
    case ERR_NO_READER: message = "No Card Reader Found"; break;
    case ERR_WRITE_FAILED: message = "Card Write Failed"; break;
    default: message = "Unknown Error"; break;
    }
    if (maxLen > 0) snprintf(text, maxLen, "%s", message);
    return ERR_OK;
}
