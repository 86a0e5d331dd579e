/*
 * Stand-in for the MTMICR scanner driver and the cheque and ID-card scanner behind it. It is not
 * the real driver and drives no device: it keeps its devices in memory and computes each reply
 * from what the caller sends (device names, query names, the DeviceSettings XML of a scan), so
 * that the library's driver calls run without the hardware. Built with gcc into libMTMICR.so.
 *
 * Devices: the names in MTMICR_DEVICES, comma-separated with blanks kept, or by default one name
 * that the library lists and one that it leaves out. A caller's name matches a listed name with
 * the blanks around both dropped. Every function returns a MICR_STATUS code; one that fills a
 * buffer takes the buffer's size in and gives the size written, or the size needed, back.
 */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Codes in the order of the library's MICR_STATUS enum. */
enum {
    ST_OK = 0, ST_BAD_PARAMETER = 2, ST_DEVICE_NOT_FOUND = 6, ST_IMAGE_NOT_FOUND = 14,
    ST_FUNCTION_NOT_SUPPORTED = 21, ST_DEVICE_NOT_OPEN = 26, ST_BAD_BUFFER_LENGTH = 56,
    ST_BAD_QUERY_PARM = 57, ST_BAD_BUFFER_SIZE = 60
};

#define MAX_DEVICES 16
#define MAX_IMAGES 8
#define REPLY_SIZE 8192

typedef struct {
    char url[64], type[8];
    unsigned size;
} image_t;

typedef struct {
    char name[128];
    int open;
    unsigned docs, checks, cards, ids, front_ink, back_ink;
    int images;
    image_t image[MAX_IMAGES];
} device_t;

static device_t devices[MAX_DEVICES];
static int device_count = -1;

static void load_devices(void) {
    const char *list = getenv("MTMICR_DEVICES");
    char names[MAX_DEVICES * 128], *name, *rest;
    if (device_count >= 0) return;
    snprintf(names, sizeof names, "%s", list ? list : "EXCELLA.EXC001,OTHER.DEV001");
    device_count = 0;
    for (name = strtok_r(names, ",", &rest); name && device_count < MAX_DEVICES; name = strtok_r(NULL, ",", &rest))
        snprintf(devices[device_count++].name, sizeof devices[0].name, "%s", name);
}

/* Copies text into buf without the blanks around it. */
static void trim(const char *text, char *buf, size_t size) {
    size_t len;
    while (*text == ' ') text++;
    snprintf(buf, size, "%s", text);
    for (len = strlen(buf); len > 0 && buf[len - 1] == ' '; len--) buf[len - 1] = '\0';
}

static device_t *find_device(const char *name) {
    char wanted[128], listed[128];
    int i;
    if (!name) return NULL;
    load_devices();
    trim(name, wanted, sizeof wanted);
    for (i = 0; i < device_count; i++) {
        trim(devices[i].name, listed, sizeof listed);
        if (strcmp(listed, wanted) == 0) return &devices[i];
    }
    return NULL;
}

/* Finds an open device, or says why there is none. */
static unsigned open_device(const char *name, device_t **device) {
    *device = find_device(name);
    if (!*device) return ST_DEVICE_NOT_FOUND;
    return (*device)->open ? ST_OK : ST_DEVICE_NOT_OPEN;
}

static unsigned put(const char *text, char *buf, unsigned *size) {
    unsigned need = (unsigned)strlen(text) + 1;
    if (!size) return ST_BAD_PARAMETER;
    if (!buf || *size < need) {
        *size = need;
        return ST_BAD_BUFFER_LENGTH;
    }
    memcpy(buf, text, need);
    *size = need;
    return ST_OK;
}

static void append(char *reply, const char *format, ...) {
    size_t len = strlen(reply);
    va_list args;
    va_start(args, format);
    vsnprintf(reply + len, REPLY_SIZE - len, format, args);
    va_end(args);
}

/* The text of <tag>...</tag> in xml, or an empty string. */
static const char *tag_value(const char *xml, const char *tag, char *buf, size_t size) {
    char open_tag[64];
    const char *start, *end;
    buf[0] = '\0';
    snprintf(open_tag, sizeof open_tag, "<%s>", tag);
    if (!xml || !(start = strstr(xml, open_tag))) return buf;
    start += strlen(open_tag);
    if ((end = strchr(start, '<')) && (size_t)(end - start) < size) {
        memcpy(buf, start, (size_t)(end - start));
        buf[end - start] = '\0';
    }
    return buf;
}

/* Ten digits from an FNV-1a hash of the device's name. */
static void serial_number(const device_t *device, char *serial) {
    uint32_t hash = 2166136261u;
    const char *p;
    for (p = device->name; *p; p++) hash = (hash ^ (unsigned char)*p) * 16777619u;
    sprintf(serial, "%010u", hash);
}

#define ROL(x, n) (((x) << (n)) | ((x) >> (32 - (n))))

static void sha1_hex(const unsigned char *data, size_t len, char *hex) {
    uint32_t h[5] = {0x67452301, 0xEFCDAB89, 0x98BADCFE, 0x10325476, 0xC3D2E1F0}, w[80];
    size_t total = (len + 8) / 64 * 64 + 64, off;
    unsigned char *m = calloc(total, 1);
    int i;
    memcpy(m, data, len);
    m[len] = 0x80;
    for (i = 0; i < 8; i++) m[total - 1 - i] = (unsigned char)((uint64_t)len * 8 >> (8 * i));
    for (off = 0; off < total; off += 64) {
        uint32_t a = h[0], b = h[1], c = h[2], d = h[3], e = h[4], f, k, t;
        for (i = 0; i < 16; i++)
            w[i] = (uint32_t)m[off + 4 * i] << 24 | (uint32_t)m[off + 4 * i + 1] << 16 | (uint32_t)m[off + 4 * i + 2] << 8 | m[off + 4 * i + 3];
        for (i = 16; i < 80; i++) w[i] = ROL(w[i - 3] ^ w[i - 8] ^ w[i - 14] ^ w[i - 16], 1);
        for (i = 0; i < 80; i++) {
            if (i < 20) { f = (b & c) | (~b & d); k = 0x5A827999; }
            else if (i < 40) { f = b ^ c ^ d; k = 0x6ED9EBA1; }
            else if (i < 60) { f = (b & c) | (b & d) | (c & d); k = 0x8F1BBCDC; }
            else { f = b ^ c ^ d; k = 0xCA62C1D6; }
            t = ROL(a, 5) + f + e + k + w[i];
            e = d; d = c; c = ROL(b, 30); b = a; a = t;
        }
        h[0] += a; h[1] += b; h[2] += c; h[3] += d; h[4] += e;
    }
    free(m);
    for (i = 0; i < 5; i++) sprintf(hex + 8 * i, "%08X", h[i]);
}

/* A blank image: the file type's magic bytes and the image's URL, then zeros. */
static unsigned char *image_bytes(const image_t *image) {
    unsigned char *bytes = calloc(image->size, 1);
    const char *magic = strcmp(image->type, "BMP") == 0 ? "BM" : strcmp(image->type, "TIF") == 0 ? "II*" : "\xFF\xD8\xFF";
    memcpy(bytes, magic, strlen(magic));
    memcpy(bytes + 4, image->url, strlen(image->url));
    return bytes;
}

static void status_xml(const device_t *device, char *reply) {
    append(reply, "<DeviceStatus><State>ONLINE</State><ManualFeeder>EMPTY</ManualFeeder>"
                  "<AutoFeeder>NOTSUP</AutoFeeder><IDFeeder>EMPTY</IDFeeder><Lamp1>OK</Lamp1><Lamp2>OK</Lamp2>"
                  "<Ink>%s</Ink><FrontInk>NOTSUP</FrontInk><Path>OK</Path><Printer>PRESENT</Printer>"
                  "<FrontPrinter>NONE</FrontPrinter><RTCBattery>OK</RTCBattery><ScanCalibStatus>FACTORY</ScanCalibStatus>"
                  "<SnsrCalibStatus>FACTORY</SnsrCalibStatus><AccessGuide>LATCHED</AccessGuide>"
                  "<ExpressEnabled>F</ExpressEnabled><USBSpeed>HI</USBSpeed><StartTimeout>0</StartTimeout>"
                  "<RawSensors>0</RawSensors></DeviceStatus>",
           device->back_ink < 1000 ? "OK" : "LOW");
}

unsigned MTMICRGetDevice(int index, char *device, unsigned *size) {
    load_devices();
    if (index < 1 || index > device_count) return ST_DEVICE_NOT_FOUND;
    return put(devices[index - 1].name, device, size);
}

unsigned MTMICROpenDevice(const char *name) {
    device_t *device = find_device(name);
    if (!device) return ST_DEVICE_NOT_FOUND;
    device->open = 1;
    return ST_OK;
}

unsigned MTMICRCloseDevice(const char *name) {
    device_t *device;
    unsigned status = open_device(name, &device);
    if (status == ST_OK) device->open = 0;
    return status;
}

unsigned MTMICRQueryInfo(const char *name, const char *info, char *xml, unsigned *size) {
    device_t *device;
    char reply[REPLY_SIZE] = "<DeviceInformation>", serial[16], type[128];
    unsigned status = open_device(name, &device);
    if (status != ST_OK) return status;
    if (info && strcmp(info, "DeviceUsage") == 0) {
        append(reply, "<DeviceUsage><ChecksRead>%u</ChecksRead><DocsRead>%u</DocsRead><CardsRead>%u</CardsRead>"
                      "<CardsScanned>%u</CardsScanned><HoursOn>0</HoursOn><HoursOp>0</HoursOp>"
                      "<InkUsed>%u</InkUsed><FrontInkUsed>%u</FrontInkUsed></DeviceUsage>",
               device->checks, device->docs, device->cards, device->ids, device->back_ink, device->front_ink);
    } else if (info && strcmp(info, "DeviceCapabilities") == 0) {
        serial_number(device, serial);
        trim(strchr(device->name, '.') ? strchr(device->name, '.') + 1 : device->name, type, sizeof type);
        append(reply, "<DeviceCapabilities><AutoFeed>F</AutoFeed><IDScan>T</IDScan><MagStripe>T</MagStripe>"
                      "<MagnePrint>F</MagnePrint><Endorse>BACK</Endorse><Firmware>1.0</Firmware><Image>BOTH</Image>"
                      "<MIRC>T</MIRC><UnitSerialNumber>%s</UnitSerialNumber><Stamp>NONE</Stamp><Color>BOTH</Color>"
                      "<MachineType>%s</MachineType><USBDriver>1.0</USBDriver><ExpressCapable>F</ExpressCapable>"
                      "</DeviceCapabilities>",
               serial, type);
    } else if (info && strcmp(info, "DeviceStatus") == 0) {
        status_xml(device, reply);
    } else {
        return ST_BAD_QUERY_PARM;
    }
    append(reply, "</DeviceInformation>");
    return put(reply, xml, size);
}

/* Only the serial number request is known: its reply is "00", the length and the serial, in hex. */
unsigned MTMICRSendCommand(const char *name, const char *command, char *xml, unsigned *size) {
    device_t *device;
    char reply[REPLY_SIZE] = "<CommandReply><CommandStatus><ReturnCode>0</ReturnCode><ReturnMsg>", serial[16];
    unsigned status = open_device(name, &device);
    size_t i;
    if (status != ST_OK) return status;
    if (!command || strcmp(command, "MSRCommand=000103\r") != 0) return ST_FUNCTION_NOT_SUPPORTED;
    serial_number(device, serial);
    append(reply, "00%02X", (unsigned)strlen(serial));
    for (i = 0; i < strlen(serial); i++) append(reply, "%02X", (unsigned char)serial[i]);
    append(reply, "</ReturnMsg></CommandStatus></CommandReply>");
    return put(reply, xml, size);
}

/* Scans one document as the DeviceSettings XML in options asks. */
unsigned MTMICRProcessCheck(const char *name, const char *options, char *result, unsigned *size) {
    device_t *device;
    char reply[REPLY_SIZE] = "<ProcessResult><CommandStatus><ReturnCode>0</ReturnCode><ReturnMsg>OK</ReturnMsg>"
                             "<KVErrCnt>0</KVErrCnt></CommandStatus>";
    char units[16], micr[16], feed[16], endorse[16], number[16], tag[32], side[16], sha[41], serial[16];
    unsigned status = open_device(name, &device), scan, width, height;
    int i, count, card, metric;
    if (status != ST_OK) return status;
    if (!options || !strstr(options, "<DeviceSettings>")) return ST_BAD_PARAMETER;
    tag_value(options, "DocUnits", units, sizeof units);
    tag_value(options, "ReadMICR", micr, sizeof micr);
    tag_value(options, "DocFeed", feed, sizeof feed);
    tag_value(options, "Endorse", endorse, sizeof endorse);
    count = atoi(tag_value(options, "Number", number, sizeof number));
    if (count < 0 || count > MAX_IMAGES) return ST_BAD_PARAMETER;

    scan = ++device->docs;
    card = strcmp(feed, "ID") == 0 || strcmp(feed, "MSR") == 0;
    if (strcmp(feed, "MSR") == 0) device->cards++;
    else if (strcmp(feed, "ID") == 0) device->ids++;
    else if (strcmp(micr, "NO") != 0) device->checks++;
    if (strcmp(endorse, "BACK") == 0 || strcmp(endorse, "BOTH") == 0) device->back_ink++;
    if (strcmp(endorse, "FRONT") == 0 || strcmp(endorse, "BOTH") == 0) device->front_ink++;

    /* A cheque is 6 by 2.75 inches and a card 3.37 by 2.13; ENGLISH gives hundredths of an inch, METRIC millimetres. */
    metric = strcmp(units, "METRIC") == 0;
    width = card ? (metric ? 86 : 337) : (metric ? 152 : 600);
    height = card ? (metric ? 54 : 213) : (metric ? 70 : 275);
    status_xml(device, reply);
    append(reply, "<DocInfo><DocUnits>%s</DocUnits><DocWidth>%u</DocWidth><DocHeight>%u</DocHeight>", units, width, height);
    serial_number(device, serial);
    if (strcmp(micr, "NO") != 0)
        append(reply, "<MICRFont>%s</MICRFont><MICRRaw>T%.9sT%010uU%04u</MICRRaw>",
               strcmp(micr, "CMC7") == 0 ? "CMC7" : "E13B", serial, device->checks, scan);
    append(reply, "</DocInfo><ImagesInfo><Number>%d</Number>", count);

    device->images = count;
    for (i = 0; i < count; i++) {
        image_t *image = &device->image[i];
        unsigned char *bytes;
        snprintf(tag, sizeof tag, "FileType%d", i + 1);
        tag_value(options, tag, image->type, sizeof image->type);
        snprintf(tag, sizeof tag, "ImageSide%d", i + 1);
        tag_value(options, tag, side, sizeof side);
        snprintf(image->url, sizeof image->url, "/images/%u_%d_%s.%s", scan, i + 1, side, image->type);
        image->size = (strcmp(image->type, "BMP") == 0 ? 8192 : strcmp(image->type, "TIF") == 0 ? 2048 : 4096) / (card ? 2 : 1);
        bytes = image_bytes(image);
        sha1_hex(bytes, image->size, sha);
        free(bytes);
        append(reply, "<ImageURL%d>%s</ImageURL%d><ImageSize%d>%u</ImageSize%d><SHAKey%d>%s</SHAKey%d>",
               i + 1, image->url, i + 1, i + 1, image->size, i + 1, i + 1, sha, i + 1);
    }
    append(reply, "</ImagesInfo>");
    if (strcmp(feed, "MSR") == 0)
        append(reply, "<MSRInfo><Number>ISO</Number><TrackData1>%%B%s%06u^CARDHOLDER/TEST^2812?</TrackData1>"
                      "<TrackData2>;%s%06u=2812?</TrackData2><TrackStatus1>OK</TrackStatus1><TrackStatus2>OK</TrackStatus2>"
                      "<TrackStatus3>NONE</TrackStatus3></MSRInfo>",
               serial, device->cards, serial, device->cards);
    append(reply, "</ProcessResult>");
    return put(reply, result, size);
}

/* The bytes of one image of the device's last scan. */
unsigned MTMICRGetImage(const char *name, const char *url, unsigned char *image, unsigned *size) {
    device_t *device;
    unsigned status = open_device(name, &device);
    unsigned char *bytes;
    int i;
    if (status != ST_OK) return status;
    for (i = 0; i < device->images; i++) {
        if (!url || strcmp(device->image[i].url, url) != 0) continue;
        if (!size) return ST_BAD_PARAMETER;
        if (!image || *size < device->image[i].size) {
            *size = device->image[i].size;
            return ST_BAD_BUFFER_SIZE;
        }
        bytes = image_bytes(&device->image[i]);
        memcpy(image, bytes, device->image[i].size);
        free(bytes);
        *size = device->image[i].size;
        return ST_OK;
    }
    return ST_IMAGE_NOT_FOUND;
}
