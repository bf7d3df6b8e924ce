/*
 * Stand-in for cbx_enc_2_0, the native Windows encryption library that 002_JallaTra declares in
 * SharedValues.vb. It exports VB_Init, VB_Encrypt, VB_Decrypt and VB_Cleanup under plain names; the
 * service's .exe.config maps the stdcall-decorated aliases onto them with Mono's dllmap/dllentry.
 * The cipher is AES in CFB-128 mode from OpenSSL's libcrypto (mode 3 read as CFB, type 2 as AES),
 * keyed from the hex text passed to VB_Init with the key length in bits as passed (128/192/256).
 * Each handle keeps its own encrypt and decrypt state, both seeded from VB_Init's 16-byte vector,
 * so the vector arguments of VB_Encrypt and VB_Decrypt are not read. Both work in place on any
 * length. Functions return 1 on success and 0 on failure; handle 0 is never valid.
 */
#include <openssl/evp.h>
#include <pthread.h>
#include <stdlib.h>
#include <string.h>

typedef struct {
    EVP_CIPHER_CTX *encrypt;
    EVP_CIPHER_CTX *decrypt;
} cbx_state;

static cbx_state **states;
static int state_count;
static pthread_mutex_t states_lock = PTHREAD_MUTEX_INITIALIZER;

static const EVP_CIPHER *cipher_for(int key_bits)
{
    switch (key_bits) {
    case 128: return EVP_aes_128_cfb128();
    case 192: return EVP_aes_192_cfb128();
    case 256: return EVP_aes_256_cfb128();
    default: return NULL;
    }
}

static int hex_value(char c)
{
    if (c >= '0' && c <= '9') return c - '0';
    if (c >= 'a' && c <= 'f') return c - 'a' + 10;
    if (c >= 'A' && c <= 'F') return c - 'A' + 10;
    return -1;
}

static cbx_state *find_state(int handle)
{
    cbx_state *state = NULL;
    pthread_mutex_lock(&states_lock);
    if (handle > 0 && handle <= state_count) state = states[handle - 1];
    pthread_mutex_unlock(&states_lock);
    return state;
}

static void free_state(cbx_state *state)
{
    EVP_CIPHER_CTX_free(state->encrypt);
    EVP_CIPHER_CTX_free(state->decrypt);
    free(state);
}

int VB_Init(int mode, unsigned char *init_vector, const char *key, int key_length, int encryption_type, int *handle)
{
    unsigned char key_bytes[32];
    const EVP_CIPHER *cipher = cipher_for(key_length);
    int key_byte_count = key_length / 8, i;
    cbx_state *state, **grown;
    (void)mode;
    (void)encryption_type;

    if (cipher == NULL || key == NULL || init_vector == NULL || handle == NULL || (int)strlen(key) < key_byte_count * 2) return 0;
    for (i = 0; i < key_byte_count; i++) {
        int high = hex_value(key[2 * i]), low = hex_value(key[2 * i + 1]);
        if (high < 0 || low < 0) return 0;
        key_bytes[i] = (unsigned char)(high * 16 + low);
    }

    state = calloc(1, sizeof *state);
    if (state == NULL) return 0;
    state->encrypt = EVP_CIPHER_CTX_new();
    state->decrypt = EVP_CIPHER_CTX_new();
    if (state->encrypt == NULL || state->decrypt == NULL
        || !EVP_EncryptInit_ex(state->encrypt, cipher, NULL, key_bytes, init_vector)
        || !EVP_DecryptInit_ex(state->decrypt, cipher, NULL, key_bytes, init_vector)) {
        free_state(state);
        return 0;
    }

    pthread_mutex_lock(&states_lock);
    grown = realloc(states, (state_count + 1) * sizeof *states);
    if (grown == NULL) {
        pthread_mutex_unlock(&states_lock);
        free_state(state);
        return 0;
    }
    states = grown;
    states[state_count++] = state;
    *handle = state_count;
    pthread_mutex_unlock(&states_lock);
    return 1;
}

static int update(int handle, int decrypt, unsigned char *input, unsigned char *output, int *text_length)
{
    cbx_state *state = find_state(handle);
    int written;
    if (state == NULL || text_length == NULL || *text_length < 0) return 0;
    return EVP_CipherUpdate(decrypt ? state->decrypt : state->encrypt, output, &written, input, *text_length);
}

int VB_Encrypt(int handle, unsigned char *init_vector, unsigned char *plain_text, unsigned char *cipher_text, int *text_length)
{
    (void)init_vector;
    return update(handle, 0, plain_text, cipher_text, text_length);
}

int VB_Decrypt(int handle, unsigned char *init_vector, unsigned char *cipher_text, unsigned char *plain_text, int *text_length)
{
    (void)init_vector;
    return update(handle, 1, cipher_text, plain_text, text_length);
}

int VB_Cleanup(int handle)
{
    cbx_state *state;
    pthread_mutex_lock(&states_lock);
    state = (handle > 0 && handle <= state_count) ? states[handle - 1] : NULL;
    if (state != NULL) states[handle - 1] = NULL;
    pthread_mutex_unlock(&states_lock);
    if (state == NULL) return 0;
    free_state(state);
    return 1;
}
