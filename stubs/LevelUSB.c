/* Stand-in for the digital level's USB driver library, and for the instrument itself: the instrument
   is the folder named by the environment variable INSTRUMENT_DIR. Its identity, settings and released
   flag live in INSTRUMENT.INI there (one "Key=Value" a line); its files (E_RECORD.TXT, FONTPAGE.TXT,
   LAYOUTSS.TXT and what USBPutFile sends) are files there. Set calls change the settings, USBSaveSettings
   writes them back and get calls read them. Every call fails until USBOpen has found the instrument.
   The release stays refused: USBCompareCode never sets the released flag and GetKey gives no key. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define STATE_FILE "INSTRUMENT.INI"
#define TEXT_LEN 20

static int opened;
static char serial_no[TEXT_LEN + 1], product_type[TEXT_LEN + 1], product_name[TEXT_LEN + 1],
            firmware[TEXT_LEN + 1];
static int unit, rounding, average_nr, inverse_staff, language, contrast, released;

static const struct { const char *key; char *text; int *number; } fields[] = {
    {"SerialNo", serial_no, NULL}, {"ProductType", product_type, NULL},
    {"ProductName", product_name, NULL}, {"Firmware", firmware, NULL},
    {"Unit", NULL, &unit}, {"Rounding", NULL, &rounding}, {"AverageNr", NULL, &average_nr},
    {"InverseStaff", NULL, &inverse_staff}, {"Language", NULL, &language},
    {"Contrast", NULL, &contrast}, {"Released", NULL, &released},
};
#define FIELD_COUNT (sizeof fields / sizeof fields[0])

/* The path of a file in the instrument's folder; the name stops at a zero byte or after 12 bytes. */
static int instrument_path(char *path, size_t size, const unsigned char *name, size_t name_len)
{
    const char *dir = getenv("INSTRUMENT_DIR");
    size_t len = 0;
    if (!dir || !*dir) return 0;
    while (len < name_len && name[len]) len++;
    snprintf(path, size, "%s/%.*s", dir, (int)len, (const char *)name);
    return 1;
}

static FILE *open_file(const char *name, size_t name_len, const char *mode)
{
    char path[4096];
    if (!instrument_path(path, sizeof path, (const unsigned char *)name, name_len)) return NULL;
    return fopen(path, mode);
}

int USBOpen(void)
{
    char line[256], *eq;
    size_t i;
    FILE *f;
    opened = 0;
    f = open_file(STATE_FILE, sizeof STATE_FILE, "r");
    if (!f) return -1;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (!(eq = strchr(line, '='))) continue;
        *eq++ = 0;
        for (i = 0; i < FIELD_COUNT; i++) {
            if (strcmp(line, fields[i].key) != 0) continue;
            if (fields[i].text) snprintf(fields[i].text, TEXT_LEN + 1, "%s", eq);
            else *fields[i].number = atoi(eq);
        }
    }
    fclose(f);
    opened = 1;
    return 0;
}

int CloseUSB(void)
{
    opened = 0;
    return 0;
}

int USBSaveSettings(void)
{
    size_t i;
    FILE *f;
    if (!opened || !(f = open_file(STATE_FILE, sizeof STATE_FILE, "w"))) return -1;
    for (i = 0; i < FIELD_COUNT; i++) {
        if (fields[i].text) fprintf(f, "%s=%s\n", fields[i].key, fields[i].text);
        else fprintf(f, "%s=%d\n", fields[i].key, *fields[i].number);
    }
    return fclose(f) == 0 ? 0 : -1;
}

/* Identity reads: the text and a zero byte, at most TEXT_LEN + 1 bytes. */
static int get_text(const char *text, unsigned char *buffer)
{
    if (!opened) return -1;
    memcpy(buffer, text, strlen(text) + 1);
    return 0;
}

int USBGetSerialNo(unsigned char *buffer) { return get_text(serial_no, buffer); }
int USBGetProductType(unsigned char *buffer) { return get_text(product_type, buffer); }
int USBGetProductName(unsigned char *buffer) { return get_text(product_name, buffer); }
int USBGetFirmwareVersion(unsigned char *buffer) { return get_text(firmware, buffer); }

/* Identity writes take a field of fixed width, ended early by a zero byte. */
static int set_text(char *text, const unsigned char *buffer, size_t width)
{
    size_t len = 0;
    if (!opened) return -1;
    while (len < width && buffer[len]) len++;
    memcpy(text, buffer, len);
    text[len] = 0;
    return 0;
}

int USBSetProductName(const unsigned char *buffer) { return set_text(product_name, buffer, 12); }
int USBSetProductType(const unsigned char *buffer) { return set_text(product_type, buffer, 8); }
int USBSetSerialNo(const unsigned char *buffer) { return set_text(serial_no, buffer, 8); }

static int get_number(int value, int *out)
{
    if (!opened) return -1;
    *out = value;
    return 0;
}

static int set_number(int *setting, int value)
{
    if (!opened) return -1;
    *setting = value;
    return 0;
}

int USBGetUnit(int *value) { return get_number(unit, value); }
int USBSetUnit(int value) { return set_number(&unit, value); }
int USBGetRounding(int *value) { return get_number(rounding, value); }
int USBSetRounding(int value) { return set_number(&rounding, value); }
int USBGetAverageNr(int *value) { return get_number(average_nr, value); }
int USBSetAverageNr(int value) { return set_number(&average_nr, value); }
int USBGetInverseStaff(int *value) { return get_number(inverse_staff, value); }
int USBSetInverseStaff(int value) { return set_number(&inverse_staff, value); }
int USBGetLanguage(int *value) { return get_number(language, value); }
int USBSetLanguage(int value) { return set_number(&language, value); }
int USBGetContrast(int *value) { return get_number(contrast, value); }
int USBSetContrast(int value) { return set_number(&contrast, value); }
int USBGetReleasedFlag(int *value) { return get_number(released, value); }

/* The size of a file on the instrument, 0 when it has none of that name. */
int USBGetFileSize(const unsigned char *name)
{
    char path[4096];
    struct stat st;
    if (!opened) return -1;
    if (!instrument_path(path, sizeof path, name, 12) || stat(path, &st) != 0) return 0;
    return (int)st.st_size;
}

/* Copies up to size bytes of a file into buffer; returns the number copied. */
int USBGetFile(const unsigned char *name, unsigned char *buffer, int size)
{
    size_t got;
    FILE *f;
    if (!opened || size < 0 || !(f = open_file((const char *)name, 12, "rb"))) return -1;
    got = fread(buffer, 1, (size_t)size, f);
    fclose(f);
    return (int)got;
}

/* Stores a file sent as one frame: a 4-byte length (the name's 12 bytes and the data), the name, and
   the data. */
int USBPutFile(const unsigned char *frame, int size)
{
    int length;
    FILE *f;
    if (!opened || size < 16) return -1;
    memcpy(&length, frame, 4);
    if (length < 12 || length + 4 > size) return -1;
    if (!(f = open_file((const char *)frame + 4, 12, "wb"))) return -1;
    fwrite(frame + 16, 1, (size_t)(length - 12), f);
    return fclose(f) == 0 ? 0 : -1;
}

/* The release code check refuses every code. */
int USBCompareCode(int code)
{
    (void)code;
    return -1;
}

/* No key is made for an instrument: the call fails and leaves the code as it was. */
int GetKey(int serial_no_value, int *code)
{
    (void)serial_no_value;
    (void)code;
    return -1;
}
