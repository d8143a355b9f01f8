; I2C slave on SDA (RB0) and SCL (RB1): each byte received is stored at FSR0 (0x20 on).
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        movlw   b'00000011'
        movwf   TRISB, A
        movlw   0x20
        movwf   SSPADD, A
        movlw   b'00110110'     ; SSPEN, CKP, I2C slave with 7-bit address
        movwf   SSPCON1, A
        lfsr    0, 0x20
wait    btfss   SSPSTAT, BF, A
        bra     wait
        movff   SSPBUF, POSTINC0
        bra     wait
        end
